' Builds the sectional profile of a bent sheet support under one stair step. It starts from the
' step's section polyline and a boundary line. Four corner points give an exterior outline of
' three straight runs joined by two fillets. That outline is offset into a fibre outline inside
' the thickness and an interior outline, and both faces are then joined into a closed sheet
' outline. From the fibre pieces the class derives bend angles, three lengths F1 to F3 that each
' run to mid-bend, and horizontal offsets X3 to X7, mirrored between left and right climbs.
' Everything is computed once in the constructor, in an order the helpers rely on because they
' read fields that earlier steps fill.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Cytetix.Ces_Geometrie
Imports System.Math

''' <summary>
''' Each instance is bound to one sectioned step and one boundary line given to the constructor.
''' Nothing is recomputed later, so a changed step or boundary needs a new instance.
''' </summary>
Public Class Ces_SupportMarcheCoupe
#Region "Attributes"
    Private _Lg_Foul As Curve
    Private _March_VCoupe As Ces_MarcheVueCoupe 'La marche de Vueorigine dont elle dérive du support
    ''' <summary>
    ''' _X1 is the inset from the left edge of the step's bounding box to SMP1, and _X2 is the inset
    ''' from the right edge to SMP2.
    ''' </summary>
    Private _X1 As Double
    Private _X2 As Double
    ''' <summary>
    ''' Fraction of the thickness Ep_Smp kept between the fibre and the interior face. The fibre
    ''' sits (1 - Fi) * Ep_Smp in from the exterior; see _D_Fi.
    ''' </summary>
    Private _Fi As Double
    Private _Ep_Smp As Double
    ''' <summary>
    ''' Bend radius input. The exterior fillets are built with R + Ep_Smp, so the thickness is added
    ''' on the exterior side.
    ''' </summary>
    Private _R As Double
    Private _NumMarche As Integer 'Le numero de la marche du support
    Private _NombreTotalMarche As Integer 'Le Nombre total de marche 
    ''' <summary>
    ''' Smp3 and Smp4 are projected onto the infinite line through this boundary. X4 and X5
    ''' intersect the fibre runs with it, both extended.
    ''' </summary>
    Private _Lg_Lim As Line 'La liste de la ligne d'emprise 

    'Les points du support de marche
    Private _SMP1 As Point3d
    ''' <summary>
    ''' SMP1 and SMP2 lie on the bottom edge of the step's bounding box. SMP3 and SMP4 are their
    ''' perpendicular feet on _Lg_Lim.
    ''' </summary>
    Private _SMP2 As Point3d
    Private _SMP3 As Point3d
    Private _SMP4 As Point3d
    'Les fleches
    Private _F1 As Double
    ''' <summary>
    ''' Each F value is a straight fibre length plus half of each adjoining fibre bend. F2 is the
    ''' middle run; F1 and F3 swap ends between climb directions.
    ''' </summary>
    Private _F2 As Double
    Private _F3 As Double
    'Les divers Smp du support de marche
    Private _SMP_Ext As Curve 'le SMP de cote Exterieur
    Private _SMP_Int As Curve 'Le SMP de cote interieur
    Private _SMP_Fi As Curve 'Le SMP de cote Fi
    Private _SMP_Tole As Curve 'Le SMP de tolerie
    'Les lignes et Arcs  des Smps du Support        
    Private _X3 As Double
    ''' <summary>
    ''' X3, X4 and X5 are horizontal distances from the step box's left edge for a right climb and
    ''' from its right edge for a left climb. X6 and X7 are derived from the fibre geometry and from
    ''' X5.
    ''' </summary>
    Private _X4 As Double
    Private _X5 As Double
    Private _X6 As Double
    Private _X7 As Double
    Private _X8 As Double
    ''' <summary>
    ''' Exterior straight runs, filled ByRef by Calcul_Smp_Ext. They run Smp3→Smp1→Smp2→Smp4, and
    ''' each offset is taken relative to that direction.
    ''' </summary>
    Private _lg_Smp3_Smp1 As Line
    Private _lg_Smp1_Smp2 As Line
    Private _lg_Smp2_Smp4 As Line
    ''' <summary>
    ''' Exterior fillets at SMP1 and SMP2. They are assigned inside Calcul_Smp_Ext rather than
    ''' returned, so anything that reads them must run after that call.
    ''' </summary>
    Private _ArcSmp1 As Arc
    Private _ArcSmp2 As Arc
    ''' <summary>
    ''' Bend lengths measured on the fibre, from Calcul_Arc_longueur_Fi.
    ''' </summary>
    Private _LongueurArCSmp1_Fi As Double
    Private _LongueurArCSmp2_Fi As Double
    Private _LgFiSmp3Smp1 As Line 'La ligne du SMp_Fi entre Smp3 et Smp1
    Private _LgFiSmp1Smp2 As Line 'La ligne du SMp_Fi entre Smp1 et Smp2
    Private _LgFiSmp2Smp4 As Line 'La ligne du SMp_Fi entre Smp2 et Smp4

    ''' <summary>
    ''' Fibre copies of the two fillets. Their midpoints anchor X3 and X6.
    ''' </summary>
    Private _ArcSmp1_Fi As Arc
    Private _ArcSmp2_Fi As Arc

    ''' <summary>
    ''' Despite the Fi in their names, these take the lengths of the exterior lines _lg_..., not of
    ''' the offset fibre lines.
    ''' </summary>
    Private _LongueurFiSmp3Smp1 As Double
    Private _LongueurFiSmp1Smp2 As Double
    Private _LongueurFiSmp2Smp4 As Double

    ''' <summary>
    ''' Distance from the exterior face to the fibre. Example: Ep_Smp = 3 and Fi = 0.4 give (1 -
    ''' 0.4) * 3 = 1.8.
    ''' </summary>
    Private _D_Fi As Double
    Private _VC_Ang_X5 As Double 'Angle de corection pour Ø lg_X5
    Private _VC_Ang_X4 As Double 'Angle de corection pour Ø lg_X4
    Private _VC_Ang_LgFoul As Double 'Angle de la lg foule
    Private _VC_Ang_NEZ As Double 'Angle du Nez en degres par rapport à l'horizontal
    Private _VC_Ang_Dos As Double 'Angle du Dos de marche
#End Region

    ''' <summary>
    ''' The order below is required. Points come first, then the exterior outline, which also sets
    ''' the fillet arcs and the ByRef lines. Fibre offsets, angles and F values follow, then X3
    ''' before X4 and X5 before X7, because X4 subtracts _X3 and X7 uses _X5.
    ''' </summary>
    Public Sub New(ByRef March_VC As Ces_MarcheVueCoupe,
                   ByVal X1 As Double, ByVal X2 As Double,
                   ByVal Fi As Double, ByVal Ep_Smp As Double,
                   ByVal R As Double, ByVal Lg_lim As Line)
        Me._Lg_Foul = March_VC._lg_Foul
        Me._March_VCoupe = March_VC
        Me._X1 = X1
        Me._X2 = X2
        Me._Fi = Fi
        Me._Ep_Smp = Ep_Smp
        Me._R = R
        Me._NumMarche = March_VC._Numero
        Me._NombreTotalMarche = March_VC._Nb_Tot_Mch
        Me._Lg_Lim = Lg_lim
        Me._D_Fi = (1 - Me._Fi) * Me._Ep_Smp
        ' Most fibre offsets use this negative distance, the same sign as the -Ep_Smp that
        ' produces the interior outline. Only the Smp3–Smp1 run takes +D_Fi.
        Dim Dif_DFI As Double = -Me._D_Fi
        Dim LgSmp3_Smp1 As Curve
        Dim LgSmp2_Smp4 As Curve
        Dim Vect_X5, Vect_X4, VectNEZ As Vector3d
        ' Landing steps skip everything. Points stay at the origin, curves stay Nothing and all
        ' numbers stay zero, so callers get no outline for a landing.
        If Me._March_VCoupe.Position <> LimonCentral.Ordre.Palier Then
            Me._SMP1 = Calcul_Smp1(Me._March_VCoupe, Me._Lg_Foul, Me._X1)
            Me._SMP2 = Calcul_Smp2(Me._March_VCoupe, Me.Lg_Foul, Me._X2)
            'SMP3 
            Me._SMP3 = Calcul_Smp3(Me._Lg_Foul, Me._SMP1)
            'SMp4
            Me._SMP4 = Calcul_Smp4(Me._Lg_Foul, Me._SMP2)
            'calcul des SMPs Exterieur
            Me._SMP_Ext = Calcul_Smp_Ext(Me._SMP1, Me._SMP2, Me._SMP3, Me._SMP4, Me._R, Me._lg_Smp3_Smp1, Me._lg_Smp1_Smp2, Me._lg_Smp2_Smp4)
            'calcul des longueurs d'Arc du SMP Ext
            Me._LongueurArCSmp1_Fi = Calcul_Arc_longueur_Fi(Me._ArcSmp1)
            Me._LongueurArCSmp2_Fi = Calcul_Arc_longueur_Fi(Me._ArcSmp2)
            ' Offsetting a straight line keeps its length, so these exterior lengths equal the
            ' fibre run lengths used in the F sums.
            Me._LongueurFiSmp3Smp1 = Me._lg_Smp3_Smp1.Length
            Me._LongueurFiSmp1Smp2 = Me._lg_Smp1_Smp2.Length
            Me._LongueurFiSmp2Smp4 = Me._lg_Smp2_Smp4.Length
            'Calcul des differents SMP Fi du Foulé
            If Me._March_VCoupe._Monter = Ces_MarcheVueCoupe.Monter.Montée_Droit Then
                ' Each piece is offset separately, rather than split out of _SMP_Fi, so the angle
                ' and X code gets plain Line and Arc objects. The Curve result is narrowed to Line
                ' or Arc on assignment.
                Me._LgFiSmp3Smp1 = Calcul_Smp_Pl(Me._lg_Smp3_Smp1, Me._D_Fi) 'pour Marche vue Coupe
                Me._LgFiSmp1Smp2 = Calcul_Smp_Pl(Me._lg_Smp1_Smp2, Dif_DFI) 'pour Marche vue Coupe
                Me._LgFiSmp2Smp4 = Calcul_Smp_Pl(Me._lg_Smp2_Smp4, Dif_DFI) 'pour Marche vue Coupe
                Me._ArcSmp1_Fi = Calcul_Smp_Pl(Me._ArcSmp1, Dif_DFI)
                Me._ArcSmp2_Fi = Calcul_Smp_Pl(Me._ArcSmp2, Dif_DFI)
            ElseIf Me._March_VCoupe._Monter = Ces_MarcheVueCoupe.Monter.Montée_Gauche Then
                ' Same sides as a right climb: the lines keep their direction and the bends their
                ' centres, so the fibre stays inside the sheet.
                Me._LgFiSmp3Smp1 = Calcul_Smp_Pl(Me._lg_Smp3_Smp1, Me._D_Fi)
                Me._LgFiSmp1Smp2 = Calcul_Smp_Pl(Me._lg_Smp1_Smp2, Dif_DFI)
                Me._LgFiSmp2Smp4 = Calcul_Smp_Pl(Me._lg_Smp2_Smp4, Dif_DFI)
                Me._ArcSmp1_Fi = Calcul_Smp_Pl(Me._ArcSmp1, Dif_DFI)
                Me._ArcSmp2_Fi = Calcul_Smp_Pl(Me._ArcSmp2, Dif_DFI)
            End If
            ' The whole exterior polyline is offset in one go. Calcul_X3 later casts this to
            ' Polyline, so the offset has to come back as a Polyline.
            Me._SMP_Fi = Calcul_Smp_Pl(Me._SMP_Ext, Dif_DFI)
            'Calcul du SMP Interieur
            Me._SMP_Int = Calcul_Smp_Pl(Me._SMP_Ext, -Me._Ep_Smp)
            'Calcule du SMP de tolerié
            Me._SMP_Tole = Calcul_SMP_Tole(Me._SMP_Ext, Me._SMP_Int)
            'Calcul la posistion de la marche de coupe
            LgSmp2_Smp4 = CType(Me._LgFiSmp2Smp4.Clone, Curve)
            ' Clones are reversed so the angles measure each fibre run's opposite direction
            ' without flipping the stored lines that X4 and X5 intersect later. Example: a run
            ' from (0,0) to (0,-10) has Angle 3π/2; reversed, it gives π/2.
            LgSmp2_Smp4.ReverseCurve()
            LgSmp3_Smp1 = CType(Me._LgFiSmp3Smp1.Clone, Curve)
            LgSmp3_Smp1.ReverseCurve()
            Me._VC_Ang_X5 = AngleFi(LgSmp2_Smp4)
            Me._VC_Ang_X4 = AngleFi(LgSmp3_Smp1)
            ' AngleFi casts to Line, so _lg_FoulVC must be a Line. These three angles are radians
            ' from the X axis, while NEZ and Dos below are in degrees.
            Me._VC_Ang_LgFoul = AngleFi(Me._March_VCoupe._lg_FoulVC)
            Vect_X4 = Me._LgFiSmp2Smp4.StartPoint.GetVectorTo(Me._LgFiSmp2Smp4.EndPoint)
            Vect_X5 = Me._LgFiSmp1Smp2.StartPoint.GetVectorTo(Me._LgFiSmp1Smp2.EndPoint)
            VectNEZ = Me._LgFiSmp3Smp1.StartPoint.GetVectorTo(Me._LgFiSmp3Smp1.EndPoint)
            ' GetAngleTo gives the unsigned angle, 0 to π, between the vectors, which is then
            ' converted to degrees. Example: Smp1→Smp2 along +X and Smp2→Smp4 at 60° from it give
            ' 180 - 60 = 120.
            Me._VC_Ang_NEZ = 180 - Ces_Trigonométrique.ConvertionRadianDegre(Vect_X4.GetAngleTo(Vect_X5))
            ' Dos is taken directly, not from 180. A Smp3→Smp1 run meeting the Smp1→Smp2 run at
            ' 90° gives 90.
            Me._VC_Ang_Dos = Ces_Trigonométrique.ConvertionRadianDegre(Vect_X5.GetAngleTo(VectNEZ))
            ' Calcul_F1 and Calcul_F3 share one formula, so these branches only decide which end
            ' run feeds F1 and which feeds F3. The middle value F2 is the same in both.
            If Me._March_VCoupe._Monter = Ces_MarcheVueCoupe.Monter.Montée_Droit Then
                Me._F1 = Calcul_F3(Me._LongueurFiSmp2Smp4, Me._LongueurArCSmp2_Fi)
                Me._F2 = Calcul_F2(Me._LongueurFiSmp1Smp2, Me._LongueurArCSmp1_Fi, Me._LongueurArCSmp2_Fi)
                Me._F3 = Calcul_F1(Me._LongueurFiSmp3Smp1, Me._LongueurArCSmp1_Fi)
            Else
                'Montée Gauche
                Me._F1 = Calcul_F1(Me._LongueurFiSmp3Smp1, Me._LongueurArCSmp1_Fi)
                Me._F2 = Calcul_F2(Me._LongueurFiSmp1Smp2, Me._LongueurArCSmp1_Fi, Me._LongueurArCSmp2_Fi)
                Me._F3 = Calcul_F3(Me._LongueurFiSmp2Smp4, Me._LongueurArCSmp2_Fi)
            End If


            'Calcul de X3
            Me._X3 = Calcul_X3(CType(Me._SMP_Fi, Polyline), Me._March_VCoupe._MarcheVueCoupe, Me._March_VCoupe._Monter)
            'Calcul de X4
            Me._X4 = Calcul_X4(Me._March_VCoupe._MarcheVueCoupe, Me._LgFiSmp3Smp1, Me._LgFiSmp2Smp4, Me._March_VCoupe._Monter, Me._Lg_Lim)
            'Calcul De X5
            Me._X5 = Calcul_X5(Me._March_VCoupe._MarcheVueCoupe, Me._LgFiSmp3Smp1, Me._LgFiSmp2Smp4, Me._March_VCoupe._Monter, Me._Lg_Lim)
            'Calcul de X7
            Me._X7 = Calcul_X7(Me._X5, March_VC._Giron + March_VC._Dépassé)
            'Calcul de X6
            Me._X6 = Calcul_X6(Me._X3, Me.F2, March_VC._Giron + March_VC._Dépassé, Me._X7)
        End If
    End Sub

#Region "Properties"
    Public Property Lg_Foul As Curve
        Get
            Return Me._Lg_Foul
        End Get
        Set(value As Curve)
        End Set
    End Property
    Public Property X1 As Double
        Get
            Return Me._X1
        End Get
        Set(value As Double)
        End Set
    End Property
    Public Property X2 As Double
        Get
            Return Me._X2
        End Get
        Set(value As Double)
        End Set
    End Property
    Public Property Fi As Double
        Get
            Return Me._Fi
        End Get
        Set(value As Double)
        End Set
    End Property
    Public Property Ep_Smp As Double
        Get
            Return Me._Ep_Smp
        End Get
        Set(value As Double)
        End Set
    End Property
    Public ReadOnly Property SMP1 As Point3d
        Get
            Return Me._SMP1
        End Get
    End Property
    Public ReadOnly Property SMP2 As Point3d
        Get
            Return Me._SMP2
        End Get
    End Property
    Public ReadOnly Property SMP3 As Point3d
        Get
            Return Me._SMP3
        End Get
    End Property
    Public ReadOnly Property SMP4 As Point3d
        Get
            Return Me._SMP4
        End Get
    End Property
    Public ReadOnly Property F1 As Double
        Get
            Return Me._F1
        End Get
    End Property
    Public ReadOnly Property F2 As Double
        Get
            Return Me._F2
        End Get
    End Property
    Public ReadOnly Property F3 As Double
        Get
            Return Me._F3
        End Get
    End Property
    Public ReadOnly Property SMT_EXT As Curve
        Get
            Return Me._SMP_Ext
        End Get
    End Property
    Public ReadOnly Property SMT_INT As Curve
        Get
            Return Me._SMP_Int
        End Get
    End Property
    Public ReadOnly Property SMT_FI As Curve
        Get
            Return Me._SMP_Fi
        End Get
    End Property
    Public ReadOnly Property SMT_Tole As Curve
        Get
            Return Me._SMP_Tole
        End Get
    End Property
    Public ReadOnly Property X3 As Double
        Get
            Return Me._X3
        End Get
    End Property
    Public ReadOnly Property X4 As Double
        Get
            Return Me._X4
        End Get
    End Property
    Public ReadOnly Property X5 As Double
        Get
            Return Me._X5
        End Get
    End Property
    Public ReadOnly Property X6 As Double
        Get
            Return Me._X6
        End Get
    End Property
    Public ReadOnly Property X7 As Double
        Get
            Return Me._X7
        End Get
    End Property
    Public ReadOnly Property MarcheVueCoupe As Ces_MarcheVueCoupe
        Get
            Return Me._March_VCoupe
        End Get
    End Property
    ''' <summary>
    ''' Radians, from Line.Angle of the reversed Smp3–Smp1 fibre run, unlike VC_Ang_NEZ and
    ''' VC_Ang_Dos, which are in degrees.
    ''' </summary>
    Public ReadOnly Property VC_Ang_X4 As Double
        Get
            Return Me._VC_Ang_X4
        End Get
    End Property
    ''' <summary>
    ''' Radians, from the reversed Smp2–Smp4 fibre run.
    ''' </summary>
    Public ReadOnly Property VC_Ang_X5 As Double
        Get
            Return Me._VC_Ang_X5
        End Get
    End Property
    Public ReadOnly Property VC_Ang_LgFoul As Double
        Get
            Return Me._VC_Ang_LgFoul
        End Get
    End Property
    Public ReadOnly Property VC_Ang_NEZ As Double
        Get
            Return Me._VC_Ang_NEZ
        End Get
    End Property
    Public ReadOnly Property VC_Ang_Dos As Double
        Get
            Return Me._VC_Ang_Dos
        End Get
    End Property
#End Region

#Region "Fonctions & Méthodes Privées"
    '//////////////////////////////Calcul du SMP1\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function Calcul_Smp1(ByVal MarchVC As Ces_MarcheVueCoupe,
                                 ByVal LgFoul As Curve, ByVal X_1 As Double)
        ' Uses the bounding box of the step's section polyline: SMP1 sits on its bottom edge, X1
        ' in from the left. Example: extents from (1000,500) to (1280,540) with X1 = 30 give SMP1
        ' = (1030,500,0).
        Dim E As Extents3d = Me._March_VCoupe._MarcheVueCoupe.GeometricExtents
        Dim Smp1 As Point3d = New Point3d(E.MinPoint.X + Me._X1,
                                          E.MinPoint.Y, 0)
        Return Smp1
    End Function
    '//////////////////////////////Calcul du SMP2\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function Calcul_Smp2(ByVal MarchVC As Ces_MarcheVueCoupe,
                                 ByVal LgFoul As Curve, ByVal X_2 As Double)
        Dim E As Extents3d = Me._March_VCoupe._MarcheVueCoupe.GeometricExtents
        ' X2 is measured in from the right edge, on the same bottom edge. With the box above and
        ' X2 = 40, SMP2 = (1240,500,0), so the Smp1–Smp2 run is horizontal. If X1 + X2 exceeds the
        ' box width, SMP2 lands left of SMP1.
        Dim Smp2 As Point3d = New Point3d(E.MaxPoint.X - Me._X2, E.MinPoint.Y, 0)
        Return Smp2
    End Function
    '//////////////////////////////Calcul du SMP3\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function Calcul_Smp3(ByVal LgFoul As Curve, ByVal Smp1 As Point3d)
        'Il s'agit ici du point le plus proche sur la ligne Lg_Lim par rapport au SMP1
        Dim Smp3 As Point3d = Me._Lg_Lim.GetClosestPointTo(Smp1, True)
        Return Smp3
    End Function
    '//////////////////////////////Calcul du SMP4\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function Calcul_Smp4(ByVal LgFoul As Curve, ByVal Smp2 As Point3d)
        'Il s'agit ici du point le plus proche sur la ligne Lg_Lim par rapport au SMP2
        Dim Smp4 As Point3d = Me._Lg_Lim.GetClosestPointTo(Smp2, True)
        Return Smp4
    End Function
    '//////////////////////////Calcul du SMP_EXT\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function Calcul_Smp_Ext(ByVal Smp1 As Point3d, ByVal Smp2 As Point3d,
                                    ByVal Smp3 As Point3d, ByVal Smp4 As Point3d,
                                    ByVal R As Double, ByRef lg_Smp3_Smp1 As Line,
                                    ByRef lg_Smp1_Smp2 As Line, ByRef lg_Smp2_Smp4 As Line)
        ' The polyline starts with the first run Smp3→Smp1. It then grows by joining the fillet,
        ' the middle run, the second fillet and the last run in that order, each piece meeting the
        ' current end.
        Dim VertexSmp As New Polyline
        ' On commence par créer la perche à retourner, les arretes et les arcs
        lg_Smp3_Smp1 = New Line(Smp3, Smp1)
        lg_Smp1_Smp2 = New Line(Smp1, Smp2)
        lg_Smp2_Smp4 = New Line(Smp2, Smp4)
        ' The fillet radius is R + Ep_Smp. The arcs are kept in fields for the fibre offsets and
        ' bend lengths, and the ByRef lines are how the constructor gets the three runs back.
        Me._ArcSmp1 = Ces_Fillet.Ces_GetFillet(lg_Smp3_Smp1, lg_Smp1_Smp2, Me._R + Me._Ep_Smp)
        Me._ArcSmp2 = Ces_Fillet.Ces_GetFillet(lg_Smp1_Smp2, lg_Smp2_Smp4, Me._R + Me._Ep_Smp)
        VertexSmp.AddVertexAt(VertexSmp.NumberOfVertices,
                                  New Point2d(lg_Smp3_Smp1.StartPoint.X,
                                              lg_Smp3_Smp1.StartPoint.Y),
                                              0, 0, 0)
        VertexSmp.AddVertexAt(VertexSmp.NumberOfVertices,
                              New Point2d(lg_Smp3_Smp1.EndPoint.X,
                                          lg_Smp3_Smp1.EndPoint.Y),
                                          0, 0, 0)
        ' Join order matters: the result must carry its arcs on the second and fourth segments,
        ' the layout Calcul_SMP_Tole reads by index.
        Dim joinEntity(3) As Entity
        joinEntity(0) = Me._ArcSmp1
        joinEntity(1) = lg_Smp1_Smp2
        joinEntity(2) = Me._ArcSmp2
        joinEntity(3) = lg_Smp2_Smp4
        VertexSmp.JoinEntities(joinEntity)
        Return VertexSmp
    End Function
    '//////////////////////////////////Calcul des SMP plans\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function Calcul_Smp_Pl(ByVal Smp_Ext As Curve, ByVal Decal As Double) As Curve
        Dim NewSMP As Curve
        ' Only the first offset curve is used. An empty result makes index 0 throw, and a first
        ' item that isn't a Curve leaves NewSMP as Nothing. Both branches return the same object;
        ' the Polyline test only changes the cast.
        Dim Smp_Fi_Coll As DBObjectCollection = Smp_Ext.GetOffsetCurves(Decal)
        If TypeOf Smp_Fi_Coll(0) Is Polyline Then
            NewSMP = CType(Smp_Fi_Coll(0), Polyline)
        ElseIf TypeOf Smp_Fi_Coll(0) Is Curve Then
            NewSMP = CType(Smp_Fi_Coll(0), Curve)
        End If
        Return NewSMP
    End Function
    '//////////////////////////////////Calcul de la longueur de l'Arc du Smp1 à Fi\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function Calcul_Arc_longueur_Fi(ByVal ArcSmp1 As Arc)
        ' Scales the fillet length by (R1 - E)/R1, which is the same bend angle at a radius E
        ' smaller, with E equal to _D_Fi. Example: R1 = 5, E = 1.8 and a quarter arc of 7.854 give
        ' 0.64 * 7.854 = 5.027.
        Dim R1 As Double = ArcSmp1.Radius
        Dim Alpha_1, Bt_1 As Double
        Alpha_1 = ArcSmp1.Length
        Dim E = Me._Ep_Smp * (1 - Me._Fi)
        Bt_1 = ((R1 - E) / R1) * Alpha_1
        Return Bt_1
    End Function
    '//////////////////////////////////Calcul du SMP de Tolerie\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function Calcul_SMP_Tole(ByVal SMP_Ext As Curve, ByVal SMP_Int As Curve)
        ' Builds a closed sheet outline from vertices 0 to 5 of each face, copying the bulges at
        ' indices 1 and 3 so the bends stay arcs.
        Dim SMP_Tole As Polyline = New Polyline
        Dim SMP_Ext_P As Polyline = TryCast(SMP_Ext, Polyline)
        Dim SMP_Int_P As Polyline = TryCast(SMP_Int, Polyline)
        ' ReverseCurve acts on the object passed in, _SMP_Ext itself. Reversed, the exterior's
        ' last vertex sits at the same end as the interior's first. The loop therefore runs back
        ' along one face, crosses that end, and runs out along the other, and Closed then joins
        ' the far end.
        SMP_Ext_P.ReverseCurve()
        Dim Pt_d As Point2d = New Point2d(SMP_Ext_P.GetPoint2dAt(0).X, SMP_Ext_P.GetPoint2dAt(0).Y)
        Dim Pt_e As Point2d = New Point2d(SMP_Ext_P.GetPoint2dAt(1).X, SMP_Ext_P.GetPoint2dAt(1).Y)
        Dim Pt_f As Point2d = New Point2d(SMP_Ext_P.GetPoint2dAt(2).X, SMP_Ext_P.GetPoint2dAt(2).Y)
        Dim Pt_g As Point2d = New Point2d(SMP_Ext_P.GetPoint2dAt(3).X, SMP_Ext_P.GetPoint2dAt(3).Y)
        Dim Pt_h As Point2d = New Point2d(SMP_Ext_P.GetPoint2dAt(4).X, SMP_Ext_P.GetPoint2dAt(4).Y)
        Dim Pt_i As Point2d = New Point2d(SMP_Ext_P.GetPoint2dAt(5).X, SMP_Ext_P.GetPoint2dAt(5).Y)
        Dim Pt_j As Point2d = New Point2d(SMP_Int_P.GetPoint2dAt(0).X, SMP_Int_P.GetPoint2dAt(0).Y)
        Dim Pt_k As Point2d = New Point2d(SMP_Int_P.GetPoint2dAt(1).X, SMP_Int_P.GetPoint2dAt(1).Y)
        Dim Pt_l As Point2d = New Point2d(SMP_Int_P.GetPoint2dAt(2).X, SMP_Int_P.GetPoint2dAt(2).Y)
        Dim Pt_m As Point2d = New Point2d(SMP_Int_P.GetPoint2dAt(3).X, SMP_Int_P.GetPoint2dAt(3).Y)
        Dim Pt_n As Point2d = New Point2d(SMP_Int_P.GetPoint2dAt(4).X, SMP_Int_P.GetPoint2dAt(4).Y)
        Dim Pt_o As Point2d = New Point2d(SMP_Int_P.GetPoint2dAt(5).X, SMP_Int_P.GetPoint2dAt(5).Y)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_d, 0, 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_e, SMP_Ext_P.GetBulgeAt(1), 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_f, 0, 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_g, SMP_Ext_P.GetBulgeAt(3), 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_h, 0, 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_i, 0, 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_j, 0, 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_k, SMP_Int_P.GetBulgeAt(1), 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_l, 0, 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_m, SMP_Int_P.GetBulgeAt(3), 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_n, 0, 0, 0)
        SMP_Tole.AddVertexAt(SMP_Tole.NumberOfVertices, Pt_o, 0, 0, 0)
        SMP_Tole.Closed = True
        Return SMP_Tole
    End Function
    '/////////////////////////////Calcul de l'angle de Fi\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Private Function AngleFi(Lg_Fi As Entity) As Double
        ' Returns Line.Angle, in radians from the X axis in the XY plane. A non-Line argument
        ' gives Nothing here, and reading Angle then fails.
        Dim LgFi As Line = TryCast(Lg_Fi, Line)
        Dim Ang_F As Double = LgFi.Angle
        Return Ang_F
    End Function
    '/////////////////////////////Calcul de la Fleche f3////////////////////////////////////////////////////
    Private Function Calcul_F1(ByVal LongueurLg As Double, ByVal LongueurArc As Double)
        ' Straight run plus half the adjoining fibre bend. Example: a run of 80 and a bend of
        ' 5.027 give 82.51.
        Dim Dem_LgArc As Double = LongueurArc / 2
        Dim Lg_Smp2 As Double = LongueurLg
        Dim F3 As Double = Dem_LgArc + Lg_Smp2
        Return F3
    End Function
    '/////////////////////////////Calcul de la Fleche f2////////////////////////////////////////////////////
    Private Function Calcul_F2(ByVal LongueurLg As Double, ByVal LongueurArc1 As Double, ByVal LongueurArc2 As Double)
        ' Middle run plus half of each bend. Example: a run of 150 and bends of 5.027 each give
        ' 155.027. Together with F1 and F3, every bend is counted exactly once across the three
        ' values.
        Dim Dem_LgArc1 As Double = LongueurArc1 / 2
        Dim Dem_LgArc2 As Double = LongueurArc2 / 2
        Dim Lg_Smp2 As Double = LongueurLg
        Dim F2 As Double = Dem_LgArc1 + Dem_LgArc2 + Lg_Smp2
        Return F2
    End Function
    '/////////////////////////////Calcul de la Fleche f1////////////////////////////////////////////////////
    Private Function Calcul_F3(ByVal LongueurLg As Double, ByVal LongueurArc As Double)
        Dim Dem_LgArc As Double = LongueurArc / 2
        Dim Lg_Smp2 As Double = LongueurLg
        Dim F1 As Double = Dem_LgArc + Lg_Smp2
        Return F1
    End Function
    '/////////////////////////////Calcul de la position du SMP1_FI à la cote de la marche de Coupe ou de Vue Coupe////////////////////////////////////
    Private Function Calcul_X3bis(ByVal Smp_Fi As Polyline, ByVal MarchCp As Polyline, ByVal Sens As Ces_MarcheVueCoupe.Monter)
        Dim ExtsFi As Extents3d = Smp_Fi.GeometricExtents
        Dim ExtsMch As Extents3d = MarchCp.GeometricExtents
        Sens = Ces_MarcheVueCoupe.Monter.Montée_Droit
        Dim X3_Signe, P_fi, P_mc As Double
        If Sens = Ces_MarcheVueCoupe.Monter.Montée_Gauche Then
            P_fi = ExtsFi.MaxPoint.X
            P_mc = ExtsMch.MaxPoint.X
            X3_Signe = Abs(P_mc - P_fi)

        ElseIf Sens = Ces_MarcheVueCoupe.Monter.Montée_Droit Then
            P_fi = ExtsFi.MinPoint.X
            P_mc = ExtsMch.MinPoint.X
            X3_Signe = Abs(P_fi - P_mc)
        Else

            X3_Signe = 0
        End If
        Return X3_Signe
    End Function

    Private Function Calcul_X3(ByVal Smp_Fi As Polyline, ByVal MarchCp As Polyline, ByVal Sens As Ces_MarcheVueCoupe.Monter)
        ' Measures horizontally from the step box edge to the midpoint of a fibre bend, taken at
        ' half its length. For a right climb this is the first bend from the left edge: min X 1000
        ' and midpoint X 1032 give 32. Any other climb value returns 0.
        Dim ExtsFi As Extents3d = Smp_Fi.GeometricExtents
        Dim ExtsMch As Extents3d = MarchCp.GeometricExtents
        Dim X3_Signe, P_mc As Double
        If Sens = Ces_MarcheVueCoupe.Monter.Montée_Gauche Then
            ' Mirror of the right climb: from the second fibre bend to the right edge.
            Dim Fi_Pt_Ctry As Point3d = Me._ArcSmp2_Fi.GetPointAtDist(Me._ArcSmp2_Fi.Length / 2)
            P_mc = ExtsMch.MaxPoint.X
            X3_Signe = Abs(P_mc - Fi_Pt_Ctry.X)

        ElseIf Sens = Ces_MarcheVueCoupe.Monter.Montée_Droit Then
            Dim Fi_Pt_Ctry As Point3d = Me._ArcSmp1_Fi.GetPointAtDist(Me._ArcSmp1_Fi.Length / 2)
            P_mc = ExtsMch.MinPoint.X
            X3_Signe = Abs(Fi_Pt_Ctry.X - P_mc)
        Else

            X3_Signe = 0
        End If
        Return X3_Signe
    End Function
    '/////////////////////////////Calcul de la position du SMP2_FI à la cote de la marche de Coupe ou de Vue Coupe////////////////////////////////////
    Private Function Calcul_X4(ByVal MarchCp As Polyline, ByVal Lg_Smp1_Smp3 As Line,
                               ByVal Lg_Smp2_Smp4 As Line, ByVal Sens As Ces_MarcheVueCoupe.Monter,
                               Lg_Lim_Decal As Line)
        ' Intersects the boundary with a fibre run, both extended, measures from the box edge and
        ' then removes X3, so _X3 must already be set. Right climb: left edge 1000, intersection X
        ' 1040 and X3 = 32 give |40 - 32| = 8. Parallel lines yield no point and 0.
        Dim ExtsMch As Extents3d = MarchCp.GeometricExtents
        Dim X4_Signe, P_mc As Double
        If Sens = Ces_MarcheVueCoupe.Monter.Montée_Gauche Then
            Dim rgPt As New Point3dCollection
            ' Left climb mirrors this, using the Smp2–Smp4 run and the right edge.
            Lg_Lim_Decal.IntersectWith(Lg_Smp2_Smp4, Intersect.ExtendBoth, rgPt, IntPtr.Zero, IntPtr.Zero)
            If rgPt.Count > 0 Then
                Dim SMP2fi As Point3d = rgPt.Item(0)
                Dim X As Double = SMP2fi.X
                P_mc = ExtsMch.MaxPoint.X
                X4_Signe = Abs(P_mc - X)
                X4_Signe = Abs(X4_Signe - Me._X3)
            Else
                X4_Signe = 0
            End If

        ElseIf Sens = Ces_MarcheVueCoupe.Monter.Montée_Droit Then
            Dim rgPt As New Point3dCollection
            Lg_Lim_Decal.IntersectWith(Lg_Smp1_Smp3, Intersect.ExtendBoth, rgPt, IntPtr.Zero, IntPtr.Zero)
            If rgPt.Count > 0 Then
                Dim SMP2fi As Point3d = rgPt.Item(0)
                Dim X As Double = SMP2fi.X
                P_mc = ExtsMch.MinPoint.X
                X4_Signe = Abs(X - P_mc)
                X4_Signe = Abs(X4_Signe - Me._X3)
            Else
                X4_Signe = 0
            End If

        End If
        Return X4_Signe
    End Function
    '/////////////////////////////Calcul de la position du SMP2_FI à la cote de la marche de Coupe ou de Vue Coupe////////////////////////////////////
    Private Function Calcul_X5(ByVal MarchCp As Polyline, ByVal Lg_Smp1_Smp3 As Line,
                               ByVal Lg_Smp2_Smp4 As Line, ByVal Sens As Ces_MarcheVueCoupe.Monter,
                               ByVal Lg_Lim_Decal As Line)
        ' Uses the run opposite the one X4 uses: Smp2–Smp4 for a right climb, Smp3–Smp1 for a left
        ' one. It is measured from the same edge and X3 is not subtracted. Example: left edge 1000
        ' and intersection 1215 give 215; no intersection gives 0.
        Dim ExtsMch As Extents3d = MarchCp.GeometricExtents
        Dim X5_Signe, P_mc As Double
        If Sens = Ces_MarcheVueCoupe.Monter.Montée_Gauche Then
            Dim rgPt As New Point3dCollection
            Lg_Lim_Decal.IntersectWith(Lg_Smp1_Smp3, Intersect.ExtendBoth, rgPt, IntPtr.Zero, IntPtr.Zero)
            If rgPt.Count > 0 Then
                Dim SMP3fi As Point3d = rgPt.Item(0)
                Dim X As Double = SMP3fi.X
                P_mc = ExtsMch.MaxPoint.X
                X5_Signe = Abs(P_mc - X)
            Else
                X5_Signe = 0
            End If

        ElseIf Sens = Ces_MarcheVueCoupe.Monter.Montée_Droit Then
            Dim rgPt As New Point3dCollection
            Lg_Lim_Decal.IntersectWith(Lg_Smp2_Smp4, Intersect.ExtendBoth, rgPt, IntPtr.Zero, IntPtr.Zero)
            If rgPt.Count > 0 Then
                Dim SMP3fi As Point3d = rgPt.Item(0)
                Dim X As Double = SMP3fi.X
                P_mc = ExtsMch.MinPoint.X
                X5_Signe = Abs(X - P_mc)
            Else
                X5_Signe = 0
            End If

        End If
        Return X5_Signe
    End Function
    '/////////////////////////////Calcul de la position de lg_X6////////////////////////////////////
    Private Function Calcul_X6(ByVal X3 As Double, ByVal F2 As Double,
                               ByVal LgMarche As Double, X7 As Double)
        ' Signed X difference from the midpoint of the second fibre bend to the end of the
        ' Smp2–Smp4 fibre run. It is negative when that end lies left of the midpoint.
        Dim Ptf3 As Point3d = Me._LgFiSmp2Smp4.EndPoint
        Dim Pt3 As Point3d = Me._ArcSmp2_Fi.GetPointAtDist(Me._ArcSmp2_Fi.Length / 2)
        Dim X6 As Double = Ptf3.X - Pt3.X
        Return X6
    End Function
    '/////////////////////////////Calcul de la position de X7////////////////////////////////////
    Private Function Calcul_X7(ByVal X5 As Double, ByVal LgMarche As Double)
        ' _Giron + _Dépassé, as passed by the constructor, minus X5. Example: 250 + 30 - 215 = 65.
        ' A negative result means X5 exceeds that depth.
        Dim Lg_Palier As Double = LgMarche - X5
        Return Lg_Palier
    End Function

#End Region
End Class
