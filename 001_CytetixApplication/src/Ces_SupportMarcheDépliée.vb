' Builds the flat (unfolded) outline of a step support plate from a Ces_SupportMarcheCoupe
' section, working in plan view along the walking-line polyline Lg_Foul. The constructor does the
' whole construction once. It finds where the step's nose and back edges cross the walking line
' and slides those edges along it by the section's X3, X4, F2 and X6 dimensions. Helper circles
' and stringer offsets then place the contact points, and width and overhang points are added
' before the straight runs and stringer-side arcs are joined into one mirrored polyline. The
' helpers move or append vertices on the shared cloned walking line and on the stringer offsets,
' so each later step sees the curves as earlier steps left them. The Déplace* methods and the
' matrix from SMDRotation then move the stored points and polylines, and the properties expose
' them.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Cytetix.Ces_Geometrie

''' <summary>
''' For a step whose Ordre is Palier the constructor skips the construction, so Pt1 to Pt12 keep
''' their default values and Pl_Sup_Dépliée stays Nothing; DéplaceElémentsSupportDéplié and
''' DéplaceTousEléments test the same condition before touching them.
''' </summary>
Public Class Ces_SupportMarcheDépliée

    ''' <summary>
    ''' Supplies every dimension (X3, X4, X6, F1, F2, F3) and angle (VC_Ang_*) used here, and the
    ''' step number that decides whether curves are extended at their start or at their end.
    ''' </summary>
    Private _Support_Marche_Coupe As Ces_SupportMarcheCoupe
    Private _LargueurLimon As Double
    Private _LargueurGauche As Double
    Private _LargueurDroite As Double
    Private _Debord As Double

    Private _MarCheVD As Entity 'Marche de la vue dessus

    'Elements pour support déplié nez
    Private _Lg_Foul As Polyline
    ''' <summary>
    ''' Segments of the exploded top-view step that cross the walking line; the one met at the
    ''' smaller distance along the walking line becomes the nose segment and the other the back
    ''' segment, with their crossing points kept in the next fields.
    ''' </summary>
    Private _McLGNez As Line
    Private _McLGDos As Line
    Private _McLGNez_PtInter As Point3d
    Private _McLGDos_PtInter As Point3d
    ''' <summary>
    ''' Points lying one first-segment length to the left and right of the walking line's start;
    ''' DécalVer uses them to tell which side an offset lies on.
    ''' </summary>
    Private _Pt_Gauche_LgFoul As Point3d
    Private _Pt_Droit_LgFoul As Point3d

    Private _LgSupMarVdNm_X3 As Line 'X3 = F2
    Private _Pt_X3 As Point3d
    Private _LgSupMarVdNm_X4 As Line 'X4 = F2 + l2

    Private _Pt_X4 As Point3d
    ''' <summary>
    ''' Centred on Pt_X3 with radius F3; its crossings with the perpendicular and with C2 give
    ''' Pt_RayPer1 and Pt_Dst1.
    ''' </summary>
    Private _C1 As Circle
    Private _LgSupMarVdPer As Line
    Private _Pt_RayPer1 As Point3d
    Private _Pt_RayPer2 As Point3d

    ''' <summary>
    ''' Distance from Pt_X4 to the perpendicular's foot Pt_RayPer2, used as the radius of C2 around
    ''' Pt_RayPer1.
    ''' </summary>
    Private _Dst_1 As Double
    Private _C2 As Circle
    Private _Pt_Dst1 As Point3d

    Private _LgSupMarVdDst As Line
    ''' <summary>
    ''' Walking line offset by half the stringer width toward the left and right reference points;
    ''' Sb_12_Dst_Decal may later move their first vertex or append one.
    ''' </summary>
    Private _Lim1 As Polyline
    Private _Lim2 As Polyline

    Private _Lg_Rad As Line

    ''' <summary>
    ''' Straight distances from Pt_X4 to where the X4 line meets each stringer; radii of C_Dst_L1
    ''' and C_Dst_L2 around Pt_Dst1.
    ''' </summary>
    Private _Dst_L1 As Double
    Private _Dst_L2 As Double
    Private _Pt_Dst_L1_Lim1 As Point3d
    Private _Pt_Dst_L2_Lim2 As Point3d

    Private _Pt_Lg_X4_Lim1 As Point3d
    Private _Pt_Lg_X4_Lim2 As Point3d

    ''' <summary>
    ''' Lengths measured along each stringer between its point on Lg_Rad and its crossing with the
    ''' X4 line, fed to CalculPente.
    ''' </summary>
    Private _Dst_Decal1 As Double
    Private _Dst_Decal2 As Double

    Private _C_Dst_L1 As Circle
    Private _C_Dst_L2 As Circle

    Private _Pt_Inter1 As Point3d
    Private _Pt_Inter2 As Point3d

    ''' <summary>
    ''' Radii of C3 and C4, produced by CalculPente from the Dst_Decal lengths and the section
    ''' angles.
    ''' </summary>
    Private _Dst_Contact1 As Double
    Private _Dst_Contact2 As Double

    Private _C3 As Circle
    Private _C4 As Circle

    ''' <summary>
    ''' Nose-side outline vertices: Pt1 and Pt2 are the contact points on the stringer sides, Pt5
    ''' and Pt6 are where the X3 line meets the support width offsets, and Pt3 and Pt4 are the
    ''' projections of Pt5 and Pt6 on the overhang line when Debord is not zero.
    ''' </summary>
    Private _Pt1 As Point3d
    Private _Pt2 As Point3d
    Private _Pt3 As Point3d
    Private _Pt4 As Point3d
    Private _Pt5 As Point3d
    Private _Pt6 As Point3d

    ''' <summary>
    ''' Walking line offset by LargueurGauche and LargueurDroite; their stretches from Pt5 to Pt7
    ''' and from Pt6 to Pt8 become the curved sides of the outline.
    ''' </summary>
    Private _LgFlLargSupGauche As Polyline
    Private _LgFlLargSupdroite As Polyline


    Private _LG_D As Line 'Ligne debord

    'Elements pour support déplié dos
    Private _LgSupMarVdNm_X3_Ar As Line
    Private _Pt_X3_Ar As Point3d

    Private _LgSupMarVdNm_X4_Ar As Line
    Private _Pt_X4_Ar As Point3d

    Private _C1_Ar As Circle

    Private _LgSupMarVdPer_Ar As Line
    Private _Pt_RayPer1_Ar As Point3d
    Private _Pt_RayPer2_Ar As Point3d

    Private _Dst_1_Ar As Double
    Private _C2_Ar As Circle
    Private _Pt_Dst1_Ar As Point3d

    Private _LgSupMarVdDst_Ar As Line

    Private _Lg_Rad_Ar As Line

    Private _Dst_L1_Ar As Double
    Private _Dst_L2_Ar As Double
    Private _Pt_Dst_L1_Lim1_Ar As Point3d
    Private _Pt_Dst_L2_Lim2_Ar As Point3d

    Private _Pt_Lg_X4_Lim1_Ar As Point3d
    Private _Pt_Lg_X4_Lim2_Ar As Point3d

    Private _Dst_Decal1_Ar As Double
    Private _Dst_Decal2_Ar As Double

    Private _C_Dst_L1_Ar As Circle
    Private _C_Dst_L2_Ar As Circle

    Private _Pt_Inter1_Ar As Point3d
    Private _Pt_Inter2_Ar As Point3d

    Private _Dst_Contact1_Ar As Double
    Private _Dst_Contact2_Ar As Double

    Private _C3_Ar As Circle
    Private _C4_Ar As Circle

    ''' <summary>
    ''' Back-side counterparts: Pt11 and Pt12 are contact points, Pt7 and Pt8 are width points on
    ''' the back X3 line, and Pt9 and Pt10 are projections on the back overhang line.
    ''' </summary>
    Private _Pt7 As Point3d
    Private _Pt8 As Point3d
    Private _Pt9 As Point3d
    Private _Pt10 As Point3d
    Private _Pt11 As Point3d
    Private _Pt12 As Point3d

    Private _LG_D_Ar As Line 'Ligne debord

    ''' <summary>
    ''' Final closed outline; replaced by its mirrored rebuild at the end of construction.
    ''' </summary>
    Private _Pl_Sup_Dépliée As Polyline

    Private _Lg_NmDebord As Line
    Private _Lg_Nm As Line
    Private _Lg_Dm As Line
    Private _Lg_DmDebord As Line

    Private _Pl_MarcheVC As Polyline
    Private _Pl_SupportVC As Polyline

    ''' <summary>
    ''' Database ids are stored and returned as given; nothing in this class derives them from its
    ''' geometry.
    ''' </summary>
    Private _ObjID_Pl_Sup_Déplié As ObjectId
    Private _ObjID_Lg_NmDebord As ObjectId
    Private _ObjID_Lg_Nm As ObjectId
    Private _ObjID_Lg_Nm1 As ObjectId
    Private _ObjID_Lg_Nm2 As ObjectId
    Private _ObjID_Lg_Dm As ObjectId
    Private _ObjID_Lg_Dm1 As ObjectId
    Private _ObjID_Lg_Dm2 As ObjectId
    Private _ObjID_Lg_DmDebord As ObjectId
    Private _ObjID_MarcheVC As ObjectId
    Private _ObjID_SupportMarcheVC As ObjectId
    ''' <summary>
    ''' Intermediate line set by X3_AR; only its crossing with the walking line is read.
    ''' </summary>
    Private LgSupMarVdNm_X3_Ar_Tmp As Line

    Public Property ObjID_Pl_Sup_Déplié As ObjectId
        Get
            Return Me._ObjID_Pl_Sup_Déplié
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_Pl_Sup_Déplié = value
        End Set
    End Property

    Public ReadOnly Property Pl_Sup_Dépliée As Polyline
        Get
            Return _Pl_Sup_Dépliée
        End Get
    End Property

    ''' <summary>
    ''' Built afresh from Pt3 and Pt4 on each read, so it follows any transform applied to those
    ''' points; with Debord zero both points keep their default values.
    ''' </summary>
    Public ReadOnly Property Lg_NmDebord As Line
        Get
            Return New Line(Me._Pt3, Me._Pt4)
        End Get
    End Property
    Public Property ObjID_Lg_NmDebord As ObjectId
        Get
            Return Me._ObjID_Lg_NmDebord
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_Lg_NmDebord = value
        End Set
    End Property
    ''' <summary>
    ''' Fresh line from Pt5 to Pt6, the nose edge at the support width.
    ''' </summary>
    Public ReadOnly Property Lg_Nm As Line
        Get
            Return New Line(Me._Pt5, Me._Pt6)
        End Get
    End Property
    Public Property ObjID_Lg_Nm As ObjectId
        Get
            Return Me._ObjID_Lg_Nm
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_Lg_Nm = value
        End Set
    End Property
    Public Property ObjID_Lg_Nm1 As ObjectId
        Get
            Return Me._ObjID_Lg_Nm1
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_Lg_Nm1 = value
        End Set
    End Property
    Public Property ObjID_Lg_Nm2 As ObjectId
        Get
            Return Me._ObjID_Lg_Nm2
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_Lg_Nm2 = value
        End Set
    End Property
    ''' <summary>
    ''' Fresh line from Pt7 to Pt8, the back edge at the support width.
    ''' </summary>
    Public ReadOnly Property Lg_Dm As Line
        Get
            Return New Line(Me._Pt7, Me._Pt8)
        End Get
    End Property
    Public Property ObjID_Lg_Dm As ObjectId
        Get
            Return Me._ObjID_Lg_Dm
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_Lg_Dm = value
        End Set
    End Property
    Public Property ObjID_Lg_Dm1 As ObjectId
        Get
            Return Me._ObjID_Lg_Dm1
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_Lg_Dm1 = value
        End Set
    End Property
    Public Property ObjID_Lg_Dm2 As ObjectId
        Get
            Return Me._ObjID_Lg_Dm2
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_Lg_Dm2 = value
        End Set
    End Property
    ''' <summary>
    ''' Fresh line from Pt9 to Pt10 on the back overhang line.
    ''' </summary>
    Public ReadOnly Property Lg_DmDebord As Line
        Get
            Return New Line(Me._Pt9, Me._Pt10)
        End Get
    End Property
    Public Property ObjID_Lg_DmDebord As ObjectId
        Get
            Return Me._ObjID_Lg_DmDebord
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_Lg_DmDebord = value
        End Set
    End Property

    Public ReadOnly Property SupportVC As Polyline
        Get
            Return Me._Pl_SupportVC
        End Get
    End Property

    ''' <summary>
    ''' Read from the section's step data; step number zero makes the curve helpers extend at the
    ''' start rather than at the end.
    ''' </summary>
    Public ReadOnly Property Numero As Integer
        Get
            Return Me._Support_Marche_Coupe.MarcheVueCoupe._Numero

        End Get
    End Property
    Public ReadOnly Property Ordre As LimonCentral.Ordre
        Get
            Return Me._Support_Marche_Coupe.MarcheVueCoupe._Ordre
        End Get
    End Property
    ''' <summary>
    ''' Returns the same polyline as SupportVC.
    ''' </summary>
    Public ReadOnly Property Pl_SuppotVC As Polyline
        Get
            Return Me._Pl_SupportVC

        End Get

    End Property
    Public ReadOnly Property Pl_MarcheVC As Polyline
        Get
            Return Me._Pl_MarcheVC

        End Get

    End Property
    Public Property ObjID_MarcheVC As ObjectId
        Get
            Return Me._ObjID_MarcheVC
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_MarcheVC = value
        End Set
    End Property

    Public Property ObjID_SupportMarcheVC As ObjectId
        Get
            Return Me._ObjID_SupportMarcheVC
        End Get
        Set(ByVal value As ObjectId)
            Me._ObjID_SupportMarcheVC = value
        End Set
    End Property
    ''' <summary>
    ''' Fold angles are passed through from the section object unchanged.
    ''' </summary>
    Public ReadOnly Property VC_Ang_Plis_Nez As Double
        Get
            Return Me._Support_Marche_Coupe.VC_Ang_NEZ
        End Get
    End Property
    Public ReadOnly Property VC_Ang_Plis_Dos As Double
        Get
            Return Me._Support_Marche_Coupe.VC_Ang_Dos
        End Get
    End Property
    ''' <summary>
    ''' Stores the section reference and reads from it; the widths and Debord are kept as given, and
    ''' a Debord of zero means no overhang lines and four fewer outline vertices.
    ''' </summary>
    Public Sub New(ByRef Support_Marche_Coupe As Ces_SupportMarcheCoupe, ByVal LargueurLimon As Double, _
                   ByVal LargueurG As Double, ByVal LargueurD As Double, ByVal Debordement As Double)
        Me._Support_Marche_Coupe = Support_Marche_Coupe
        ' The walking line taken next is a clone because Décompose_Marche, DécalLongPolyline and
        ' the offsets derived from it move or append vertices, which must not alter the section's
        ' own polyline.
        Me._MarCheVD = Me._Support_Marche_Coupe.MarcheVueCoupe._Marche1

        'test gestion polyline à 2 bulge
        Me._Lg_Foul = CType(Me._Support_Marche_Coupe.Lg_Foul.Clone, Polyline)

        Me._LargueurLimon = LargueurLimon
        Me._LargueurGauche = LargueurG
        Me._LargueurDroite = LargueurD
        Me._Debord = Debordement


        ' Both section polylines are kept as the section exposes them and are transformed in place
        ' by DéplaceElémentsPalier and DéplaceTousEléments.
        Me._Pl_MarcheVC = Me._Support_Marche_Coupe.MarcheVueCoupe.MarcheVueCoupe
        Me._Pl_SupportVC = Me._Support_Marche_Coupe.SMT_Tole


        ' A landing gets no unfolded support; only the fields set above are filled.
        If Me._Support_Marche_Coupe.MarcheVueCoupe._Ordre <> LimonCentral.Ordre.Palier Then

            'décompose pour avoir ligne de foulée sans bulge
            Décompose_Marche()

            'recupération coordonnées début et fin ligne foulée coutant marche
            'retourne
            'gauche
            'droit
            'selon point de départ commançant à la marche
            PT_G_D_LgFoul(Me._Pt_Gauche_LgFoul, Me._Pt_Droit_LgFoul, Me._Lg_Foul)

            'Partie sup marche vue dessus
            Me._LgSupMarVdNm_X3 = Me.DécalLongPolyline(Me._Lg_Foul, Me._McLGNez, Me._Support_Marche_Coupe.X3, Me._McLGNez_PtInter)
            ' Where the nose line, slid by X3 along the walking line, meets the walking line
            ' (extended); Intersection returns the default point if they do not meet.
            Me._Pt_X3 = Me.Intersection(Me._Lg_Foul, Me._LgSupMarVdNm_X3, Intersect.ExtendThis)

            ' X4 is measured from Pt_X3, not from the nose crossing, so this line lies X4 further
            ' along the walking line than the X3 line.
            Me._LgSupMarVdNm_X4 = Me.DécalLongPolyline(Me._Lg_Foul, Me._LgSupMarVdNm_X3, Me._Support_Marche_Coupe.X4, Me._Pt_X3)
            Me._Pt_X4 = Me.Intersection(Me._Lg_Foul, Me._LgSupMarVdNm_X4, Intersect.ExtendThis)

            Me._C1 = New Circle(Me._Pt_X3, Me._Lg_Foul.Normal, Me._Support_Marche_Coupe.F3)
            ' True keeps the crossing of C1 farther from the perpendicular's foot.
            Me.Sb_4_LgSupMarVdPer(Me._LgSupMarVdNm_X4, Me._Pt_X3, Me._C1, Me._LgSupMarVdPer, Me._Pt_RayPer1, Me._Pt_RayPer2, True)

            ' Zero when Pt_X4 is the foot itself, which Fct_7_PtDst1 handles by returning
            ' Pt_RayPer1.
            Me._Dst_1 = Me._Pt_X4.DistanceTo(Me._Pt_RayPer2)
            Me._C2 = New Circle(Me._Pt_RayPer1, Me._Lg_Foul.Normal, Me._Dst_1)

            ' Pt_Dst1 lies F3 from Pt_X3 and Dst_1 from Pt_RayPer1, taking the crossing nearer
            ' Pt_X4.
            Me._Pt_Dst1 = Me.Fct_7_PtDst1(Me._C1, Me._C2, Me._Pt_RayPer1, Me._Pt_X4)

            ' Parallel copy of the X3 line passing through Pt_Dst1.
            Me._LgSupMarVdDst = CloneDécal(Me._LgSupMarVdNm_X3, Me._Pt_X3, Me._Pt_Dst1)

            'recherche des limon
            'décalage en prenant en compte le point de linter possible autre que formé par la marche dans DecalVer
            Me._Lim1 = Me.DécalVer(Me._Lg_Foul, Me._LargueurLimon / 2, Me._Pt_Gauche_LgFoul)
            ' Each stringer is the offset whose start lies nearer the left or right reference
            ' point. Both are built after the X3 and X4 slides, so they follow any extension those
            ' slides made to the walking line.
            Me._Lim2 = Me.DécalVer(Me._Lg_Foul, Me._LargueurLimon / 2, Me._Pt_Droit_LgFoul)

            'dessine ligne haut bas limon pour exercice 
            Dim PtDpGauchLim1 As Point3d
            Dim PtDpGauchLim2 As Point3d

            ' Projections of Pt_X4 onto each stringer (extended); the line between them therefore
            ' ends on both stringers.
            PtDpGauchLim1 = Me._Lim1.GetClosestPointTo(Me._Pt_X4, True)
            PtDpGauchLim2 = Me._Lim2.GetClosestPointTo(Me._Pt_X4, True)

            Me._Lg_Rad = New Line(PtDpGauchLim1, PtDpGauchLim2)


            ' Fills the stringer points and the radii Dst_L1 and Dst_L2 through ByRef fields.
            Me.Sb_11_DstLimons(Me._Lim1, Me._Lim2, Me._Lg_Rad, Me._LgSupMarVdNm_X4, Me._Pt_X4, _
                               Me._Pt_Dst_L1_Lim1, Me._Pt_Dst_L2_Lim2, Me._Pt_Lg_X4_Lim1, Me._Pt_Lg_X4_Lim2, _
                               Me._Dst_L1, Me._Dst_L2)

            ' May extend Lim1 and Lim2 in place before measuring along them, so the back-side
            ' calls below work on the extended stringers.
            Me.Sb_12_Dst_Decal(Me._Lim1, Me._Pt_Dst_L1_Lim1, Me._Lim2, Me._Pt_Dst_L2_Lim2, Me._Pt_Lg_X4_Lim1, _
                                  Me._Pt_Lg_X4_Lim2, Me._Dst_Decal1, Me._Dst_Decal2)

            ' Circles around Pt_Dst1 reaching as far as Pt_X4 reaches each stringer along the X4
            ' line.
            Me._C_Dst_L1 = New Circle(Me._Pt_Dst1, Me._Lg_Foul.Normal, Me._Dst_L1)
            Me._C_Dst_L2 = New Circle(Me._Pt_Dst1, Me._Lg_Foul.Normal, Me._Dst_L2)


            Dim Cepend1 As Polyline
            Dim Cepend2 As Polyline
            ' Offsets at a fixed 500 units serve as side markers: Sb_14_Pt_Inter keeps the circle
            ' hit nearer the marker on its side. They are reused for the back side.
            Cepend1 = Me.DécalVer(Me._Lg_Foul, 500, Me._Pt_Gauche_LgFoul)
            Cepend2 = Me.DécalVer(Me._Lg_Foul, 500, Me._Pt_Droit_LgFoul)

            ' Where each Dst_L circle crosses the shifted X3 line on that stringer's side; the
            ' default point results when there are not exactly two crossings.
            Me._Pt_Inter1 = Me.Sb_14_Pt_Inter(Me._C_Dst_L1, Me._LgSupMarVdDst, Cepend1)
            Me._Pt_Inter2 = Me.Sb_14_Pt_Inter(Me._C_Dst_L2, Me._LgSupMarVdDst, Cepend2)
            ' VC_Ang_X4 and VC_Ang_LgFoul turn the along-stringer length into the contact radius;
            ' a Dst_Decal of zero yields zero.
            Me._Dst_Contact1 = Me.CalculPente(Me._Dst_Decal1, Me._Support_Marche_Coupe.VC_Ang_X4, Me._Support_Marche_Coupe.VC_Ang_LgFoul)
            Me._Dst_Contact2 = Me.CalculPente(Me._Dst_Decal2, Me._Support_Marche_Coupe.VC_Ang_X4, Me._Support_Marche_Coupe.VC_Ang_LgFoul)

            Me._C3 = New Circle(Me._Pt_Inter1, Me._Lg_Foul.Normal, Me._Dst_Contact1)
            Me._C4 = New Circle(Me._Pt_Inter2, Me._Lg_Foul.Normal, Me._Dst_Contact2)

            ' With Avant True, the choice between the two crossings of C3 and C_Dst_L1 follows the
            ' order of the X4 point and the Lg_Rad point along the stringer. With a near-zero
            ' radius, Pt_Inter1 itself is used.
            Me._Pt1 = Me.InterC3_C_Dst(Me._C3, Me._C_Dst_L1, Me._Lim1, Me._Pt_Lg_X4_Lim1, Me._Pt_Dst_L1_Lim1, Me._Pt_Inter1, True)

            Me._Pt2 = Me.InterC3_C_Dst(Me._C4, Me._C_Dst_L2, Me._Lim2, Me._Pt_Lg_X4_Lim2, Me._Pt_Dst_L2_Lim2, Me._Pt_Inter2, True)

            '-------------------------------------------------------------
            '        largueur faux support
            '-------------------------------------------------------------

            Me._LgFlLargSupGauche = Me.DécalVer(Me._Lg_Foul, Me._LargueurGauche, Me._Pt_Gauche_LgFoul)
            ' Support width offsets, chosen by DécalVer with the same left and right reference
            ' points as the stringers.
            Me._LgFlLargSupdroite = Me.DécalVer(Me._Lg_Foul, Me._LargueurDroite, Me._Pt_Droit_LgFoul)

            ' The extended X3 line meets each width offset; when there are several hits, the one
            ' nearest Pt_X3 is kept.
            Me._Pt5 = Me.Intersection_Pt_plus_Proche(Me._LgSupMarVdNm_X3, Me._LgFlLargSupGauche, Me._Pt_X3)
            Me._Pt6 = Me.Intersection_Pt_plus_Proche(Me._LgSupMarVdNm_X3, Me._LgFlLargSupdroite, Me._Pt_X3)

            ' The overhang line is the X3 line offset by Debord toward the side whose start is
            ' nearer Pt1. Pt3 and Pt4 are the perpendicular projections of Pt5 and Pt6 on it.
            If Me._Debord <> 0 Then
                Me._LG_D = Me.Sb_19_LgD(Me._Lg_Foul, Me._LgSupMarVdNm_X3, Me._Pt1, Me._Debord)

                Me._Pt3 = Me._LG_D.GetClosestPointTo(Me._Pt5, True)
                Me._Pt4 = Me._LG_D.GetClosestPointTo(Me._Pt6, True)

            End If

            '-------------------------------------------------------------
            '        Dos 
            '------------------------------------------------------------
            'Partie sup marche vue dessus
            Me._LgSupMarVdNm_X3_Ar = Me.X3_AR(Me._Lg_Foul, Me._LgSupMarVdNm_X3, Me._Support_Marche_Coupe.F2, Me._Pt_X3, Me._McLGDos_PtInter, Me._McLGDos)

            ' X3_AR places the back line at the walking-line position reached by sliding the nose
            ' X3 line by F2, keeping the back edge's direction.
            Me._Pt_X3_Ar = Me.Intersection(Me._Lg_Foul, Me._LgSupMarVdNm_X3_Ar, Intersect.ExtendThis)

            ' X6 is measured from Pt_X3_Ar, as X4 was from Pt_X3.
            Me._LgSupMarVdNm_X4_Ar = Me.DécalLongPolyline(Me._Lg_Foul, Me._LgSupMarVdNm_X3_Ar, Me._Support_Marche_Coupe.X6, Me._Pt_X3_Ar)
            Me._Pt_X4_Ar = Me.Intersection(Me._Lg_Foul, Me._LgSupMarVdNm_X4_Ar, Intersect.ExtendThis)

            ' Back-side circle uses F1 in place of F3.
            Me._C1_Ar = New Circle(Me._Pt_X3_Ar, Me._Lg_Foul.Normal, Me._Support_Marche_Coupe.F1)
            ' False keeps the crossing of C1_Ar nearer the perpendicular's foot, the opposite
            ' choice to the nose side.
            Me.Sb_4_LgSupMarVdPer(Me._LgSupMarVdNm_X4_Ar, Me._Pt_X3_Ar, Me._C1_Ar, Me._LgSupMarVdPer_Ar, Me._Pt_RayPer1_Ar, Me._Pt_RayPer2_Ar, False)
            Me._Dst_1_Ar = Me._Pt_X4_Ar.DistanceTo(Me._Pt_RayPer2_Ar)
            Me._C2_Ar = New Circle(Me._Pt_RayPer1_Ar, Me._Lg_Foul.Normal, Me._Dst_1_Ar)

            Me._Pt_Dst1_Ar = Me.Fct_7_PtDst1(Me._C1_Ar, Me._C2_Ar, Me._Pt_RayPer1_Ar, Me._Pt_X4_Ar)

            Me._LgSupMarVdDst_Ar = CloneDécal(Me._LgSupMarVdNm_X3_Ar, Me._Pt_X3_Ar, Me._Pt_Dst1_Ar)

            'dessine ligne haut bas limon pour exercice 
            Dim PtDpDouhautLim1 As Point3d
            Dim PtDpDouhautLim2 As Point3d
            ' Same stringers as the nose side, possibly already extended by the nose-side
            ' Sb_12_Dst_Decal call.
            PtDpDouhautLim1 = Me._Lim1.GetClosestPointTo(Me._Pt_X4_Ar, True)
            PtDpDouhautLim2 = Me._Lim2.GetClosestPointTo(Me._Pt_X4_Ar, True)

            Me._Lg_Rad_Ar = New Line(PtDpDouhautLim1, PtDpDouhautLim2)

            Me.Sb_11_DstLimons(Me._Lim1, Me._Lim2, Me._Lg_Rad_Ar, Me._LgSupMarVdNm_X4_Ar, Me._Pt_X4_Ar, _
                               Me._Pt_Dst_L1_Lim1_Ar, Me._Pt_Dst_L2_Lim2_Ar, Me._Pt_Lg_X4_Lim1_Ar, Me._Pt_Lg_X4_Lim2_Ar, _
                               Me._Dst_L1_Ar, Me._Dst_L2_Ar)

            ' Can extend the stringers once more at the same end.
            Me.Sb_12_Dst_Decal(Me._Lim1, Me._Pt_Dst_L1_Lim1_Ar, Me._Lim2, Me._Pt_Dst_L2_Lim2_Ar, Me._Pt_Lg_X4_Lim1_Ar,
                               Me._Pt_Lg_X4_Lim2_Ar, Me._Dst_Decal1_Ar, Me._Dst_Decal2_Ar)

            Me._C_Dst_L1_Ar = New Circle(Me._Pt_Dst1_Ar, Me._Lg_Foul.Normal, Me._Dst_L1_Ar)
            Me._C_Dst_L2_Ar = New Circle(Me._Pt_Dst1_Ar, Me._Lg_Foul.Normal, Me._Dst_L2_Ar)

            ' Reuses the 500-unit side markers built for the nose side.
            Me._Pt_Inter1_Ar = Me.Sb_14_Pt_Inter(Me._C_Dst_L1_Ar, Me._LgSupMarVdDst_Ar, Cepend1)

            Me._Pt_Inter2_Ar = Me.Sb_14_Pt_Inter(Me._C_Dst_L2_Ar, Me._LgSupMarVdDst_Ar, Cepend2)

            ' VC_Ang_X5 replaces VC_Ang_X4 for the back side.
            Me._Dst_Contact1_Ar = Me.CalculPente(Me._Dst_Decal1_Ar, Me._Support_Marche_Coupe.VC_Ang_X5, Me._Support_Marche_Coupe.VC_Ang_LgFoul)
            Me._Dst_Contact2_Ar = Me.CalculPente(Me._Dst_Decal2_Ar, Me._Support_Marche_Coupe.VC_Ang_X5, Me._Support_Marche_Coupe.VC_Ang_LgFoul)

            Me._C3_Ar = New Circle(Me._Pt_Inter1_Ar, Me._Lg_Foul.Normal, Me._Dst_Contact1_Ar)
            Me._C4_Ar = New Circle(Me._Pt_Inter2_Ar, Me._Lg_Foul.Normal, Me._Dst_Contact2_Ar)

            ' Avant False inverts the crossing choice made for Pt1 and Pt2.
            Me._Pt11 = Me.InterC3_C_Dst(Me._C3_Ar, Me._C_Dst_L1_Ar, Me._Lim1, Me._Pt_Lg_X4_Lim1_Ar, Me._Pt_Dst_L1_Lim1_Ar, Me._Pt_Inter1_Ar, False)
            Me._Pt12 = Me.InterC3_C_Dst(Me._C4_Ar, Me._C_Dst_L2_Ar, Me._Lim2, Me._Pt_Lg_X4_Lim2_Ar, Me._Pt_Dst_L2_Lim2_Ar, Me._Pt_Inter2_Ar, False)

            ' Uses the same width offsets as the nose side, so the curved sides run from Pt5 to
            ' Pt7 and from Pt6 to Pt8.
            Me._Pt7 = Me.Intersection_Pt_plus_Proche(Me._LgSupMarVdNm_X3_Ar, Me._LgFlLargSupGauche, Me._Pt_X3_Ar)
            Me._Pt8 = Me.Intersection_Pt_plus_Proche(Me._LgSupMarVdNm_X3_Ar, Me._LgFlLargSupdroite, Me._Pt_X3_Ar)

            If Me._Debord <> 0 Then
                ' Negating Debord leaves the candidate pair unchanged, because DécalVer tries both
                ' +Dst and −Dst; the side is settled by which start is nearer Pt11.
                Me._LG_D_Ar = Me.Sb_19_LgD(Me._Lg_Foul, Me._LgSupMarVdNm_X3_Ar, Me._Pt11, -Me._Debord)

                Me._Pt9 = Me._LG_D_Ar.GetClosestPointTo(Me._Pt7, True)
                Me._Pt10 = Me._LG_D_Ar.GetClosestPointTo(Me._Pt8, True)

            End If


            '----------------------------------------------------------------------------
            '             Assemblage des lignes et partie courbe sur limon
            '----------------------------------------------------------------------------
            Dim PlTempNz As New Polyline()
            ' The outline runs Pt1, Pt2, (Pt4), Pt6, right width arc to Pt8, (Pt10), Pt12, Pt11,
            ' (Pt9), Pt7, left width arc to Pt5, (Pt3) and back to Pt1; the bracketed points are
            ' added only when Debord is not zero.
            Dim PlTempDs As New Polyline
            Dim PartCurve1 As Curve
            Dim PartCurve2 As Curve

            'contour déplié
            'coté nez
            PlTempNz.AddVertexAt(PlTempNz.NumberOfVertices, Me.Pt3dTo2d(Me._Pt1), 0, 0, 0)
            PlTempNz.AddVertexAt(PlTempNz.NumberOfVertices, Me.Pt3dTo2d(Me._Pt2), 0, 0, 0)

            If Me._Debord <> 0 Then
                PlTempNz.AddVertexAt(PlTempNz.NumberOfVertices, Me.Pt3dTo2d(Me._Pt4), 0, 0, 0)
            End If

            ' Pt6 ends the nose run so that the right width piece from Pt6 to Pt8 can join onto
            ' it.
            PlTempNz.AddVertexAt(PlTempNz.NumberOfVertices, Me.Pt3dTo2d(Me._Pt6), 0, 0, 0)

            'creation partie de polyline limon coté nez
            PartCurve1 = Me.FctPartOffCurve(Me._LgFlLargSupdroite, Me._Pt6, Me._Pt8)

            'coté dos
            PlTempDs.AddVertexAt(PlTempDs.NumberOfVertices, Me.Pt3dTo2d(Me._Pt8), 0, 0, 0)

            If Me._Debord <> 0 Then
                PlTempDs.AddVertexAt(PlTempDs.NumberOfVertices, Me.Pt3dTo2d(Me._Pt10), 0, 0, 0)
            End If

            ' Pt12 comes before Pt11 so the back run continues from the right side toward the
            ' left.
            PlTempDs.AddVertexAt(PlTempDs.NumberOfVertices, Me.Pt3dTo2d(Me._Pt12), 0, 0, 0)
            PlTempDs.AddVertexAt(PlTempDs.NumberOfVertices, Me.Pt3dTo2d(Me._Pt11), 0, 0, 0)

            If Me._Debord <> 0 Then
                PlTempDs.AddVertexAt(PlTempDs.NumberOfVertices, Me.Pt3dTo2d(Me._Pt9), 0, 0, 0)
            End If

            PlTempDs.AddVertexAt(PlTempDs.NumberOfVertices, Me.Pt3dTo2d(Me._Pt7), 0, 0, 0)

            'creation partie de polyline limon
            PartCurve2 = Me.FctPartOffCurve(Me._LgFlLargSupGauche, Me._Pt5, Me._Pt7)

            'créaction polyline avec largeur faux support coté dos
            Dim PlTempDsB As New Polyline()
            ' Closing run from the left width piece back to Pt1.
            PlTempDsB.AddVertexAt(PlTempDsB.NumberOfVertices, Me.Pt3dTo2d(Me._Pt5), 0, 0, 0)

            If Me._Debord <> 0 Then
                PlTempDsB.AddVertexAt(PlTempDsB.NumberOfVertices, Me.Pt3dTo2d(Me._Pt3), 0, 0, 0)
            End If

            PlTempDsB.AddVertexAt(PlTempDsB.NumberOfVertices, Me.Pt3dTo2d(Me._Pt1), 0, 0, 0)


            'explode des objets
            Dim DBcol As New DBObjectCollection
            ' Exploding turns the pieces into separate segments and arcs that JoinEntities can
            ' attach to PlTempNz; joining relies on their end points coinciding.
            PartCurve1.Explode(DBcol)
            PlTempDs.Explode(DBcol)
            PlTempDsB.Explode(DBcol)
            PartCurve2.Explode(DBcol)

            'cration despoly
            Dim LgEntToJoin(DBcol.Count - 1) As Entity
            ' Copies the exploded objects into the array JoinEntities takes.
            Dim CpteArDespoly As Integer = 0
            For Each ent As Entity In DBcol
                LgEntToJoin(CpteArDespoly) = ent
                CpteArDespoly = CpteArDespoly + 1
            Next

            PlTempNz.JoinEntities(LgEntToJoin)

            Me._Pl_Sup_Dépliée = PlTempNz

            ' Mirrors the outline and Pt1 to Pt12 together, so the point fields stay on the
            ' outline.
            Me.MirrorTousElementsResultats()

        End If

    End Sub
    ''' <summary>
    ''' Returns the nose X3 line slid along the walking line by F2 (kept in LgSupMarVdNm_X3_Ar_Tmp).
    ''' The method then measures the walking-line gap between that line's crossing and the back
    ''' edge's crossing. The back edge slid back by that gap is returned. Example: X3 line at 100
    ''' and F2 of 150 give 250; with the back edge at 300 the gap is 50, so the result crosses at
    ''' 250. If the slid line lands at 320, the gap is 20 and the result crosses at 280. Both
    ''' crossings must exist, since element 0 of each collection is read.
    ''' </summary>
    Public Function X3_AR(ByVal Lg_Foul As Polyline, ByVal LgSupMarVdNm_X3 As Line, _
           ByVal F2 As Double, ByVal Pt_X3 As Point3d, ByVal McLGDos_PtInter As Point3d, _
           ByVal McLGDos As Line) As Line


        Me.LgSupMarVdNm_X3_Ar_Tmp = DécalLongPolyline(Lg_Foul, LgSupMarVdNm_X3, F2, Pt_X3)

        'Point d'intersection et distance entre les deux points d'ntersection
        'point intersection entre ligne foulée et X3AR
        Dim PtSupMarVdNm_X3_Ar_Cllct As New Point3dCollection()
        Dim DstX3 As Double
        Dim DstDos As Double
        Dim PtSup As IntPtr = New IntPtr()
        Dim PtInf As IntPtr = New IntPtr()
        Dim SupportMarcheDécalée As Line
        Me.LgSupMarVdNm_X3_Ar_Tmp.IntersectWith(Lg_Foul, Intersect.OnBothOperands, PtSupMarVdNm_X3_Ar_Cllct, PtSup, PtInf)
        ' Distance of the slid line's crossing along the walking line; IntersectWith needs both
        ' operands to actually meet here.
        DstX3 = Lg_Foul.GetDistAtPoint(PtSupMarVdNm_X3_Ar_Cllct(0))
        PtSupMarVdNm_X3_Ar_Cllct.Clear()
        McLGDos.IntersectWith(Lg_Foul, Intersect.OnBothOperands, PtSupMarVdNm_X3_Ar_Cllct, PtSup, PtInf)
        DstDos = Lg_Foul.GetDistAtPoint(PtSupMarVdNm_X3_Ar_Cllct(0))
        ' Absolute value, so the back edge is moved toward the walking line's start whichever
        ' crossing lies further.
        Dim DstInter As Double = Math.Abs(DstX3 - DstDos)

        SupportMarcheDécalée = DécalLongPolyline(Lg_Foul, McLGDos, -DstInter, McLGDos_PtInter)

        Return SupportMarcheDécalée

    End Function


    ''' <summary>
    ''' Moves only the step section polyline; used when no unfolded support exists.
    ''' </summary>
    Public Sub DéplaceElémentsPalier(ByVal mtx3d As Matrix3d)
        Me._Pl_MarcheVC.TransformBy(mtx3d)

    End Sub
    ''' <summary>
    ''' Moves the twelve outline points and the outline, leaving the section polylines where they
    ''' are, and does nothing for a landing. Points are structures, so each result is reassigned,
    ''' while the polyline is transformed in place.
    ''' </summary>
    Public Sub DéplaceElémentsSupportDéplié(ByVal mtx3d As Matrix3d)
        If Me._Support_Marche_Coupe.MarcheVueCoupe._Ordre <> LimonCentral.Ordre.Palier Then
            Me._Pt1 = Me._Pt1.TransformBy(mtx3d)
            Me._Pt2 = Me._Pt2.TransformBy(mtx3d)
            Me._Pt3 = Me._Pt3.TransformBy(mtx3d)
            Me._Pt4 = Me._Pt4.TransformBy(mtx3d)
            Me._Pt5 = Me._Pt5.TransformBy(mtx3d)
            Me._Pt6 = Me._Pt6.TransformBy(mtx3d)
            Me._Pt7 = Me._Pt7.TransformBy(mtx3d)
            Me._Pt8 = Me._Pt8.TransformBy(mtx3d)
            Me._Pt9 = Me._Pt9.TransformBy(mtx3d)
            Me._Pt10 = Me._Pt10.TransformBy(mtx3d)
            Me._Pt11 = Me._Pt11.TransformBy(mtx3d)
            Me._Pt12 = Me._Pt12.TransformBy(mtx3d)
            Me._Pl_Sup_Dépliée.TransformBy(mtx3d)

        End If
    End Sub
    ''' <summary>
    ''' As DéplaceElémentsSupportDéplié, and also moves both section polylines; for a landing it
    ''' moves nothing, not even the section polyline.
    ''' </summary>
    Public Sub DéplaceTousEléments(ByVal mtx3d As Matrix3d)
        If Me._Support_Marche_Coupe.MarcheVueCoupe._Ordre <> LimonCentral.Ordre.Palier Then
            Me._Pt1 = Me._Pt1.TransformBy(mtx3d)
            Me._Pt2 = Me._Pt2.TransformBy(mtx3d)
            Me._Pt3 = Me._Pt3.TransformBy(mtx3d)
            Me._Pt4 = Me._Pt4.TransformBy(mtx3d)
            Me._Pt5 = Me._Pt5.TransformBy(mtx3d)
            Me._Pt6 = Me._Pt6.TransformBy(mtx3d)
            Me._Pt7 = Me._Pt7.TransformBy(mtx3d)
            Me._Pt8 = Me._Pt8.TransformBy(mtx3d)
            Me._Pt9 = Me._Pt9.TransformBy(mtx3d)
            Me._Pt10 = Me._Pt10.TransformBy(mtx3d)
            Me._Pt11 = Me._Pt11.TransformBy(mtx3d)
            Me._Pt12 = Me._Pt12.TransformBy(mtx3d)
            Me._Pl_Sup_Dépliée.TransformBy(mtx3d)
            Me._Pl_MarcheVC.TransformBy(mtx3d)
            Me._Pl_SupportVC.TransformBy(mtx3d)

        End If

    End Sub
    ''' <summary>
    ''' Mirrors the outline about the line through its extents' minimum point and the point
    ''' Calcul_Pt_HautGauche gives for those extents. Needs _Pl_Sup_Dépliée to have valid extents.
    ''' </summary>
    Private Sub MirrorTousElementsResultats()


        Dim ext3d As Extents3d = Me._Pl_Sup_Dépliée.GeometricExtents

        Dim Mtx3d As Matrix3d = Matrix3d.Mirroring(New Line3d(ext3d.MinPoint, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautGauche(ext3d)))

        Dim PlTemp As New Polyline()
        PlTemp = Me._Pl_Sup_Dépliée.GetTransformedCopy(Mtx3d)
        ' Reversal keeps the vertex order running the same way round after the mirror swapped it.
        PlTemp.ReverseCurve()

        Dim cpt As Integer
        cpt = 0

        Dim PlMirror As New Polyline

        Do While cpt < PlTemp.NumberOfVertices

            ' Rebuilds each vertex with its bulge sign flipped and its widths kept; the rebuilt
            ' copy is then closed.
            PlMirror.AddVertexAt(cpt, Pt3dTo2d(PlTemp.GetPoint3dAt(cpt)), -PlTemp.GetBulgeAt(cpt), PlTemp.GetStartWidthAt(cpt), PlTemp.GetEndWidthAt(cpt))

            cpt = cpt + 1

        Loop

        PlMirror.Closed = True

        ' The same matrix moves the stored points so that the Lg_* properties match the mirrored
        ' outline.
        Me._Pt1 = Me._Pt1.TransformBy(Mtx3d)
        Me._Pt2 = Me._Pt2.TransformBy(Mtx3d)
        Me._Pt3 = Me._Pt3.TransformBy(Mtx3d)
        Me._Pt4 = Me._Pt4.TransformBy(Mtx3d)
        Me._Pt5 = Me._Pt5.TransformBy(Mtx3d)
        Me._Pt6 = Me._Pt6.TransformBy(Mtx3d)
        Me._Pt7 = Me._Pt7.TransformBy(Mtx3d)
        Me._Pt8 = Me._Pt8.TransformBy(Mtx3d)
        Me._Pt9 = Me._Pt9.TransformBy(Mtx3d)
        Me._Pt10 = Me._Pt10.TransformBy(Mtx3d)
        Me._Pt11 = Me._Pt11.TransformBy(Mtx3d)
        Me._Pt12 = Me._Pt12.TransformBy(Mtx3d)



        Me._Pl_Sup_Dépliée = PlMirror

    End Sub


    ''' <summary>
    ''' Returns, without applying it, a rotation about the midpoint of Pt5–Pt7. It turns the line
    ''' through the midpoints of the chords Pt5–Pt7 and Pt6–Pt8 to an angle of π/2, pointing along
    ''' +Y. Example: a line angle of 0.3 rad gives a rotation of π/2 − 0.3 ≈ 1.271 rad, and an angle
    ''' of 3.5 rad gives about −1.929 rad. Straight chords are used, so the width arcs do not affect
    ''' the result.
    ''' </summary>
    Public Function SMDRotation() As Matrix3d

        Dim DstFlGauche As Double = Me._Pt5.DistanceTo(Me._Pt7)

        Dim DstFlDroite As Double = Me._Pt6.DistanceTo(Me._Pt8)

        Dim lg1 As New Line(Me._Pt5, Me._Pt7)

        Dim lg2 As New Line(Me._Pt6, Me._Pt8)
        Dim Pt1 As Point3d = lg1.GetPointAtDist(DstFlGauche / 2)
        Dim Pt2 As Point3d = lg2.GetPointAtDist(DstFlDroite / 2)
        Dim lg3 As New Line(Pt1, Pt2)

        Dim Ang As Double = lg3.Angle

        Dim AngRot As Double = (Math.PI / 2) - Ang
        Dim Mtx3D As Matrix3d = Matrix3d.Rotation(AngRot, Vector3d.ZAxis, Pt1)

        Return Mtx3D

    End Function
    ''' <summary>
    ''' Returns the piece of Pl lying between Pt1 and Pt2, or Nothing when neither selection below
    ''' finds one.
    ''' </summary>
    Private Function FctPartOffCurve(ByVal Pl As Polyline, ByVal Pt1 As Point3d, ByVal Pt2 As Point3d) As Curve
        Dim DBpl As DBObjectCollection
        Dim DBCurve As Curve
        Dim LgSplit As New Point3dCollection()

        ' Points off the curve are replaced by their closest point on the extended curve so that
        ' the split can use them.
        If Not Ces_Curve.IsPointOnCurve(Pl, Pt1) Then
            Pt1 = Pl.GetClosestPointTo(Pt1, True)
        End If
        If Not Ces_Curve.IsPointOnCurve(Pl, Pt2) Then
            Pt2 = Pl.GetClosestPointTo(Pt2, True)
        End If

        LgSplit.Add(Pt1)
        LgSplit.Add(Pt2)

        ' Splitting at two interior points gives three pieces, of which the middle one has both
        ' points as its ends.
        DBpl = Pl.GetSplitCurves(LgSplit)

        Dim CurveSplit As Curve

        For Each CurveSplit In DBpl

            ' Point3d equality compares the pieces' ends with the two split points.
            If (CurveSplit.StartPoint = Pt1 Or CurveSplit.EndPoint = Pt1) And (CurveSplit.StartPoint = Pt2 Or CurveSplit.EndPoint = Pt2) Then
                DBCurve = CurveSplit

            End If
        Next

        ' Fallback when no piece matched: with exactly two pieces the shorter is taken; any other
        ' count leaves the result Nothing.
        If DBCurve Is Nothing Then
            If DBpl.Count = 2 Then
                Dim polTemp1 As Polyline = DBpl(0)
                Dim polTemp2 As Polyline = DBpl(1)

                If polTemp1.Length > polTemp2.Length Then
                    DBCurve = polTemp2
                Else
                    DBCurve = polTemp1
                End If

            End If
        End If
        Return DBCurve
    End Function
    ''' <summary>
    ''' Drops Z for the Point2d arguments of the Polyline vertex calls.
    ''' </summary>
    Private Function Pt3dTo2d(ByVal Pt3d As Point3d) As Point2d

        Dim pt2d As New Point2d(Pt3d.X, Pt3d.Y)
        Return pt2d
    End Function
    ''' <summary>
    ''' Rotates a copy of the walking line's first exploded segment 90° about its start to get the
    ''' left point, then −180° from there to get the right point. Example: a segment from (0,0) to
    ''' (10,0) gives left (0,10) and right (0,−10). The first piece must be a Line for the
    ''' assignment to succeed.
    ''' </summary>
    Private Sub PT_G_D_LgFoul(ByRef Pt_Gauche_LgFoul As Point3d, ByRef Pt_Droit_LgFoul As Point3d,
                              ByRef Lgfoul As Polyline)

        Dim LgCol As New DBObjectCollection
        Lgfoul.Explode(LgCol)

        Dim LgLgFl As Line
        LgLgFl = LgCol.Item(0)

        LgLgFl.TransformBy(Matrix3d.Rotation(Math.PI / 2,
                                           Vector3d.ZAxis,
                                           LgLgFl.StartPoint))

        Pt_Gauche_LgFoul = LgLgFl.EndPoint

        LgLgFl.TransformBy(Matrix3d.Rotation(-Math.PI,
                                          Vector3d.ZAxis,
                                          LgLgFl.StartPoint))

        Pt_Droit_LgFoul = LgLgFl.EndPoint

    End Sub
    Private Function DécalLongPolyline(ByRef Pl As Polyline, ByRef Lg As Line, ByVal Dst As Double,
                                       ByVal Pt_Inter As Point3d) As Line
        Dim copLg As Line = Lg.Clone
        Dim DstInterPtPl As Double
        Dim DstFoulfin As Double = Pl.GetDistAtPoint(Pl.EndPoint)
        'pt démarage sur ligne foulée
        If Ces_Curve.IsPointOnCurve(Pl, Pt_Inter) Then
            ' Arc-length position of the starting point along Pl.
            DstInterPtPl = Pl.GetDistAtPoint(Pt_Inter)
        Else
            'si point d'intersection pas sur la ligne
            ' recherche quelque part sur la ligne de décalage par rapport au pt inntersect sur foul initial
            If Me._Support_Marche_Coupe.MarcheVueCoupe._Numero <> 0 Then
                ' For a nonzero step number, the off-line point becomes Pl's new end, so its
                ' position and the end length coincide.
                Pl.AddVertexAt(Pl.NumberOfVertices, Me.Pt3dTo2d(Pt_Inter), 0, 0, 0)
                DstInterPtPl = Pl.GetDistAtPoint(Pt_Inter)
                DstFoulfin = DstInterPtPl


            Else

                ' For step zero, the off-line point replaces Pl's first vertex and so becomes
                ' position zero.
                Pl.SetPointAt(0, Me.Pt3dTo2d(Pt_Inter))
                DstInterPtPl = 0
                DstFoulfin = Pl.Length

            End If


        End If

        Dim DstTot As Double = DstInterPtPl + Dst



        'Si le Décalage dépasse la longueur de foulée alors marche d'angle
        'sur tragédien
        If Not (DstFoulfin > DstTot) Then
            'allonge foulée
            'recupère dernier seg
            Dim DifDst As Double = Math.Abs(DstFoulfin - DstTot)
            ' Overshoot case: this point lies DifDst before the end, so the vector from it to the
            ' end has length DifDst, provided the last segment is straight and at least that long.
            Dim PtAvEnd As Point3d = Pl.GetPointAtDist(DstFoulfin - DifDst)
            Dim Vect As Vector3d = PtAvEnd.GetVectorTo(Pl.EndPoint)
            Dim PtEnd As Point3d
            PtEnd = Pl.EndPoint + Vect
            Pl.SetPointAt(Pl.NumberOfVertices - 1, Me.Pt3dTo2d(PtEnd))
        End If

        ' Point Dst along Pl from Pt_Inter, whose offset from Pt_Inter is the translation applied
        ' to the copy.
        Dim pt_inter3d As Point3d = Pl.GetPointAtDist(DstTot)
        'donne vecteur pour déplacer la ligne profondeur sur le point d'intersection
        Dim Vect1 As Vector3d = Pt_Inter.GetVectorTo(pt_inter3d)

        copLg.TransformBy(Matrix3d.Displacement(Vect1))
        Return copLg
    End Function
    ''' <summary>
    ''' Returns the first intersection point, or the default Point3d when the curves do not meet
    ''' under Opt; ExtendThis extends Lg1.
    ''' </summary>
    Private Function Intersection(ByRef Lg1 As Curve, ByVal Lg2 As Curve, ByVal Opt As Intersect) As Point3d

        Dim PtInterCllct As New Point3dCollection
        Dim IntPtrSup As New IntPtr()

        Lg1.IntersectWith(Lg2, Opt, PtInterCllct, IntPtrSup, Nothing)

        If PtInterCllct.Count > 0 Then
            Return PtInterCllct(0)
        End If

    End Function
    ''' <summary>
    ''' Returns a copy of lg moved by the vector from Pt1 to pt2, keeping its direction and length.
    ''' </summary>
    Private Function CloneDécal(ByRef lg As Line, ByVal Pt1 As Point3d, ByVal pt2 As Point3d) As Entity
        Dim LgTemp As Line
        LgTemp = lg.Clone

        Dim vect As Vector3d = Pt1.GetVectorTo(pt2)
        LgTemp.TransformBy(Matrix3d.Displacement(vect))

        Return LgTemp
    End Function
    ''' <summary>
    ''' Offsets Lg by +Dst and −Dst and returns the offset whose start point lies nearer Pt, or
    ''' Nothing when neither offset exists. Example: starts at (5,10) and (5,−10) with Pt at (0,20)
    ''' give distances of about 11.2 and 30.4, so the +Dst offset is returned. Equal distances also
    ''' return the +Dst offset. Only the first curve of each offset result is considered.
    ''' </summary>
    Private Function DécalVer(ByRef Lg As Curve, ByVal Dst As Double, ByVal Pt As Point3d) As Object

        Dim Ep As Boolean = True
        Dim En As Boolean = True

        Dim LgPlusVer As Curve
        Dim LgMoinVer As Curve
        Dim LgRes As Curve
        Dim DBcolPlus As DBObjectCollection
        Dim DBcolMoin As DBObjectCollection

        DBcolPlus = Lg.GetOffsetCurves(Dst)

        If DBcolPlus.Count > 0 Then
            If TypeOf DBcolPlus(0) Is Polyline Then
                LgPlusVer = DBcolPlus(0)
            ElseIf TypeOf DBcolPlus(0) Is Line Then
                LgPlusVer = DBcolPlus(0)
            ElseIf TypeOf DBcolPlus(0) Is Curve Then
                LgPlusVer = DBcolPlus(0)
            End If
        Else
            Ep = False
        End If


        DBcolMoin = Lg.GetOffsetCurves(-Dst)


        If DBcolMoin.Count > 0 Then
            If TypeOf DBcolMoin(0) Is Polyline Then
                LgMoinVer = DBcolMoin(0)
            ElseIf TypeOf DBcolMoin(0) Is Line Then
                LgMoinVer = DBcolMoin(0)
            ElseIf TypeOf DBcolMoin(0) Is Curve Then
                LgMoinVer = DBcolMoin(0)
            End If
        Else
            En = False
        End If

        'donnera le limon le plus proche du milieu 
        If En And Ep Then
            ' A single successful offset is returned without comparing distances.
            If LgPlusVer.StartPoint.DistanceTo(Pt) > LgMoinVer.StartPoint.DistanceTo(Pt) Then
                LgRes = LgMoinVer
            Else
                LgRes = LgPlusVer
            End If
        ElseIf Ep Then
            LgRes = LgPlusVer
        ElseIf En Then
            LgRes = LgMoinVer
        End If

        Return LgRes
    End Function
    ''' <summary>
    ''' Explodes the top-view step and intersects each segment with the walking line, extended. The
    ''' first two segments it meets become nose and back, ordered by their position along the
    ''' walking line. A crossing beyond the walking line extends it first, at the start for step
    ''' zero or at the end otherwise. With one crossing the back is set and the nose stays Nothing;
    ''' with none both stay Nothing. Segments that are not Lines give Nothing through TryCast.
    ''' </summary>
    Private Sub Décompose_Marche()

        Dim DbCol As New DBObjectCollection
        Dim EntPht1 As Entity
        Dim EntPht2 As Entity
        Dim PtPht1 As Point3d
        Dim PtPht2 As Point3d
        Dim DstpPht1 As Double = -1
        Dim DstpPht2 As Double = -1
        Dim DstPht As Double
        Me._MarCheVD.Explode(DbCol)
        Dim CurvCollct As Point3dCollection
        For Each obj In DbCol
            CurvCollct = New Point3dCollection
            Dim IntPtrSup As New IntPtr()
            ' ExtendThis extends the walking line, so edges beyond its ends are still found.
            Me._Lg_Foul.IntersectWith(obj, Intersect.ExtendThis, CurvCollct, IntPtrSup, Nothing)

            If CurvCollct.Count > 0 Then
                If Not Ces_Curve.IsPointOnCurve(Me._Lg_Foul, CurvCollct(0)) Then
                    If Me._Support_Marche_Coupe.MarcheVueCoupe._Numero = 0 Then
                        ' A crossing within tolerance of the start counts as position zero;
                        ' otherwise the first vertex moves onto the crossing, which then also sits
                        ' at zero.
                        If (Me._Lg_Foul.StartPoint - CurvCollct(0)).Length <= Ces_Tolérence.EqualPoint Then
                            DstPht = 0
                        Else
                            Me._Lg_Foul.SetPointAt(0, New Point2d(CurvCollct(0).X, CurvCollct(0).Y))
                            DstPht = Me._Lg_Foul.GetDistAtPoint(CurvCollct(0))
                        End If

                    ElseIf Me._Support_Marche_Coupe.MarcheVueCoupe._Numero <> 0 Then
                        If (Me._Lg_Foul.EndPoint - CurvCollct(0)).Length <= Ces_Tolérence.EqualPoint Then
                            DstPht = Me._Lg_Foul.Length
                        Else
                            ' After appending, the crossing is the end, so the distance added to
                            ' Length is zero and the position equals the new length.
                            Me._Lg_Foul.AddVertexAt(Me._Lg_Foul.NumberOfVertices, New Point2d(CurvCollct(0).X, CurvCollct(0).Y), 0, 0, 0)
                            DstPht = Me._Lg_Foul.Length + Me._Lg_Foul.EndPoint.DistanceTo(CurvCollct(0))
                        End If

                    End If

                Else
                    DstPht = Me._Lg_Foul.GetDistAtPoint(CurvCollct(0))
                End If
                ' Minus one marks an empty slot; further crossings after the second are ignored.
                If DstpPht1 = -1 Then
                    DstpPht1 = DstPht
                    EntPht1 = obj
                    PtPht1 = CurvCollct(0)

                ElseIf DstpPht2 = -1 Then
                    DstpPht2 = DstPht
                    EntPht2 = obj
                    PtPht2 = CurvCollct(0)
                End If
            End If

        Next

        ' The crossing further along the walking line is taken as the back edge.
        If DstpPht1 > DstpPht2 Then
            Me._McLGDos = TryCast(EntPht1, Line)
            Me._McLGNez = TryCast(EntPht2, Line)
            Me._McLGNez_PtInter = PtPht2
            Me._McLGDos_PtInter = PtPht1
        Else
            Me._McLGDos = TryCast(EntPht2, Line)
            Me._McLGNez = TryCast(EntPht1, Line)
            Me._McLGDos_PtInter = PtPht2
            Me._McLGNez_PtInter = PtPht1

        End If

    End Sub
    ''' <summary>
    ''' Drops a perpendicular from Pt_X3 to the X4 line (extended), giving the foot Pt_RayPer2. It
    ''' then intersects C1 with the line through the foot and Pt_X3, extended, which passes through
    ''' C1's centre. PlusGrdPlusPetit True keeps the crossing farther from the foot, False the
    ''' nearer one. Example: Pt_X3 at (0,0), foot at (0,−30) and radius 10 give crossings at (0,10),
    ''' 40 away, and (0,−10), 20 away. True picks (0,10) and False picks (0,−10). Without two
    ''' crossings, Pt_RayPer1 keeps its previous value.
    ''' </summary>
    Private Sub Sb_4_LgSupMarVdPer(ByVal LgSupMarVdNm_X4 As Line, ByVal Pt_X3 As Point3d, _
                                   ByVal C1 As Circle, ByRef LgSupMarVdPer As Line, ByRef Pt_RayPer1 As Point3d, _
                                   ByRef Pt_RayPer2 As Point3d, ByRef PlusGrdPlusPetit As Boolean)
        ''Ligne SupMarVdPer Exercice ORI section /006


        Pt_RayPer2 = LgSupMarVdNm_X4.GetClosestPointTo(Pt_X3, True)
        LgSupMarVdPer = New Line(Pt_RayPer2, Pt_X3)
        Dim PtIntercllct As New Point3dCollection
        Dim ptIntrCir As IntPtr = New IntPtr()
        C1.IntersectWith(New Line(Pt_RayPer2, Pt_X3), Intersect.ExtendArgument, PtIntercllct, ptIntrCir, Nothing)
        If PtIntercllct.Count = 2 Then
            Dim Pt1 As Point3d = PtIntercllct.Item(0)
            Dim Pt2 As Point3d = PtIntercllct.Item(1)
            Dim DstPt1 As Double = Pt_RayPer2.DistanceTo(Pt1)
            Dim DstPt2 As Double = Pt_RayPer2.DistanceTo(Pt2)

            If PlusGrdPlusPetit Then
                If DstPt1 > DstPt2 Then
                    Pt_RayPer1 = Pt1
                Else
                    Pt_RayPer1 = Pt2
                End If

                LgSupMarVdPer = New Line(Pt_RayPer2, Pt_RayPer1)
            Else
                If DstPt1 < DstPt2 Then
                    Pt_RayPer1 = Pt1
                Else
                    Pt_RayPer1 = Pt2
                End If
                LgSupMarVdPer = New Line(Pt_RayPer2, Pt_RayPer1)
            End If


        End If


    End Sub
    ''' <summary>
    ''' Returns the crossing of C1 and C2 nearer PtX4. A near-zero C2 radius, where Pt_X4 coincides
    ''' with the perpendicular's foot, returns Pt_RayPer1 directly. Tangent or separate circles,
    ''' with a count other than two, return the default Point3d.
    ''' </summary>
    Private Function Fct_7_PtDst1(ByVal C1 As Circle, ByVal C2 As Circle, _
                                  ByVal Pt_RayPer1 As Point3d, ByVal PtX4 As Point3d) As Point3d
        If Not (C2.Radius < Ces_Tolérence.EqualPoint And C2.Radius > -Ces_Tolérence.EqualPoint) Then
            Dim PtsIntersectC1C2 As New Point3dCollection()
            Dim ptrInter As IntPtr = New IntPtr()
            C1.IntersectWith(C2, Intersect.OnBothOperands, PtsIntersectC1C2, ptrInter, Nothing)

            'Si il ajoute un cas isoltéré si les courbes sont tangentes
            If PtsIntersectC1C2.Count = 2 Then
                Dim PtInter1 As Point3d = PtsIntersectC1C2(0)
                Dim PtInter2 As Point3d = PtsIntersectC1C2(1)
                Dim DstPt1 As Double = PtX4.DistanceTo(PtInter1)
                Dim DstPt2 As Double = PtX4.DistanceTo(PtInter2)

                If DstPt1 > DstPt2 Then
                    Return PtInter2
                Else
                    Return PtInter1
                End If
            End If

        Else
            Return Pt_RayPer1
        End If

    End Function
    ''' <summary>
    ''' Chooses between the C1/C2 crossings using the C1 and walking-line crossing nearest
    ''' Pt_RayPer1 as the reference point. When the circles do not cross twice it returns element 0
    ''' of the collection.
    ''' </summary>
    Private Function Fct_7_PtDst1old(ByVal C1 As Circle, ByVal C2 As Circle, ByVal lgFoul As Polyline, _
                                  ByVal Pt_RayPer1 As Point3d, ByVal PtX4 As Point3d) As Point3d
        If Not (C2.Radius < Ces_Tolérence.EqualPoint And C2.Radius > -Ces_Tolérence.EqualPoint) Then
            Dim PtsIntersectC1C2 As New Point3dCollection()
            Dim ptrInter As IntPtr = New IntPtr()
            C1.IntersectWith(C2, Intersect.OnBothOperands, PtsIntersectC1C2, ptrInter, Nothing)
            Dim PtsInterSetL1 As New Point3dCollection()
            Dim ptrInter2 As IntPtr = New IntPtr()
            Dim PtInterChoisirLgFoulC1 As Point3d

            'recupère les intersections de C1 avec la ligne foulée pour savoir le point d'intersection de
            ' C1 avec la ligne foulée le plus proche du point sur le rayon perpendiculaire (Pt_RayPer1)
            C1.IntersectWith(lgFoul, Intersect.ExtendArgument, PtsInterSetL1, ptrInter2, Nothing)

            'Ici, supression du cas où points d'intersection sont les meme 
            'Fosse s'il ajoute un cas isolé pour les points tengent.
            If PtsInterSetL1.Count = 2 Then
                Dim PtInter1 As Point3d = PtsInterSetL1(0)
                Dim PtInter2 As Point3d = PtsInterSetL1(1)
                If PtInter1.DistanceTo(Pt_RayPer1) < PtInter2.DistanceTo(Pt_RayPer1) Then
                    PtInterChoisirLgFoulC1 = PtInter1
                Else
                    PtInterChoisirLgFoulC1 = PtInter2
                End If

            End If

            'par rapport à PtInterChoisirLgFoulC1 calcul du point d'intersection de c1 avec c2 le plus proche 
            If PtsIntersectC1C2.Count = 2 Then
                ' The C1/C2 crossing nearer the chosen walking-line point wins.
                If PtInterChoisirLgFoulC1.DistanceTo(PtsIntersectC1C2(0)) < PtInterChoisirLgFoulC1.DistanceTo(PtsIntersectC1C2(1)) Then
                    Return PtsIntersectC1C2(0)

                Else
                    Return PtsIntersectC1C2(1)
                End If
            Else
                Return PtsIntersectC1C2(0)
            End If


        Else
            Return Pt_RayPer1
        End If

    End Function
    ''' <summary>
    ''' Finds each stringer's point on Lg_Rad (both curves bounded) and its crossing with the X4
    ''' line, where the stringer is extended. Dst_L1 and Dst_L2 are the straight distances from
    ''' Pt_X4 to those X4 crossings. Points that are not found come back as the default Point3d.
    ''' </summary>
    Private Sub Sb_11_DstLimons(ByVal Lim1 As Polyline, ByVal Lim2 As Polyline, ByVal Lg_Rad As Line, _
                                ByVal LgSupMarVdNm_X4 As Line, ByVal Pt_X4 As Point3d, _
                                ByRef Pt_Dst_L1_Lim1 As Point3d, ByRef Pt_Dst_L2_Lim2 As Point3d, _
                                ByRef Pt_Lg_X4_Lim1 As Point3d, ByRef Pt_Lg_X4_Lim2 As Point3d, _
                                ByRef Dst_L1 As Double, ByRef Dst_L2 As Double)

        Pt_Dst_L1_Lim1 = Me.Intersection(Lim1, Lg_Rad, Intersect.OnBothOperands)
        Pt_Dst_L2_Lim2 = Me.Intersection(Lim2, Lg_Rad, Intersect.OnBothOperands)
        Pt_Lg_X4_Lim1 = Me.Intersection(Lim1, LgSupMarVdNm_X4, Intersect.ExtendThis)
        Pt_Lg_X4_Lim2 = Me.Intersection(Lim2, LgSupMarVdNm_X4, Intersect.ExtendThis)


        '---------determine la plus grd distance entre les points décalés et les points des lides
        'distance entre Pt_Dst_L1_Lim1 et Pt_Lg_x4_Lim1
        Dst_L1 = Pt_X4.DistanceTo(Pt_Lg_X4_Lim1)

        'distance entre Pt_Dst_L2_Lim2 et Pt_Lg_x4_Lim2

        Dst_L2 = Pt_X4.DistanceTo(Pt_Lg_X4_Lim2)

    End Sub
    ''' <summary>
    ''' If either point is off a stringer, that stringer is extended to the point farther from its
    ''' current start (step zero, by moving the first vertex) or from its end (other steps, by
    ''' appending). Each Dst_Decal is then the gap between the two points' positions along the
    ''' stringer. Example: positions 40 and 55 give 15. lim1 and lim2 are changed in place.
    ''' </summary>
    Private Sub Sb_12_Dst_Decal(ByRef lim1 As Polyline, ByVal Pt_Dst_L1_Lim1 As Point3d, _
                        ByRef lim2 As Polyline, ByVal Pt_Dst_L2_Lim2 As Point3d, _
                        ByVal Pt_Lg_X4_Lim1 As Point3d, ByVal Pt_Lg_X4_Lim2 As Point3d, _
                        ByRef Dst_Decal1 As Double, ByRef Dst_Decal2 As Double)


        ' Extension makes GetDistAtPoint below measure points that originally lay past the
        ' stringer's end.
        If Not Ces_Curve.IsPointOnCurve(lim1, Pt_Dst_L1_Lim1) Or Not Ces_Curve.IsPointOnCurve(lim1, Pt_Lg_X4_Lim1) Then
            If Me._Support_Marche_Coupe.MarcheVueCoupe._Numero = 0 Then
                Dim DstPtDecalC1Lim1 As Double = lim1.StartPoint.DistanceTo(Pt_Dst_L1_Lim1)
                Dim DstPtX4Lim1 As Double = lim1.StartPoint.DistanceTo(Pt_Lg_X4_Lim1)
                Dim PtAAjouterLim As Point3d
                If DstPtX4Lim1 > DstPtDecalC1Lim1 Then
                    PtAAjouterLim = Pt_Lg_X4_Lim1
                Else
                    PtAAjouterLim = Pt_Dst_L1_Lim1

                End If
                lim1.SetPointAt(0, New Point2d(PtAAjouterLim.X, PtAAjouterLim.Y))
            Else
                Dim DstPtDecalC1Lim1 As Double = lim1.EndPoint.DistanceTo(Pt_Dst_L1_Lim1)
                Dim DstPtX4Lim1 As Double = lim1.EndPoint.DistanceTo(Pt_Lg_X4_Lim1)
                Dim PtAAjouterLim As Point3d
                If DstPtX4Lim1 > DstPtDecalC1Lim1 Then
                    PtAAjouterLim = Pt_Lg_X4_Lim1
                Else
                    PtAAjouterLim = Pt_Dst_L1_Lim1

                End If
                lim1.AddVertexAt(lim1.NumberOfVertices, New Point2d(PtAAjouterLim.X, PtAAjouterLim.Y), 0, 0, 0)

            End If
        End If
        If Not Ces_Curve.IsPointOnCurve(lim2, Pt_Dst_L2_Lim2) Or Not Ces_Curve.IsPointOnCurve(lim2, Pt_Lg_X4_Lim2) Then
            If Me._Support_Marche_Coupe.MarcheVueCoupe._Numero = 0 Then
                Dim DstPtDecalC1Lim1 As Double = lim2.StartPoint.DistanceTo(Pt_Dst_L2_Lim2)
                Dim DstPtX4Lim1 As Double = lim2.StartPoint.DistanceTo(Pt_Lg_X4_Lim2)
                Dim PtAAjouterLim As Point3d
                If DstPtX4Lim1 > DstPtDecalC1Lim1 Then
                    PtAAjouterLim = Pt_Lg_X4_Lim2
                Else
                    PtAAjouterLim = Pt_Dst_L2_Lim2

                End If
                lim2.SetPointAt(0, New Point2d(PtAAjouterLim.X, PtAAjouterLim.Y))
            Else
                Dim DstPtDecalC1Lim1 As Double = lim2.EndPoint.DistanceTo(Pt_Dst_L2_Lim2)
                Dim DstPtX4Lim1 As Double = lim2.EndPoint.DistanceTo(Pt_Lg_X4_Lim2)
                Dim PtAAjouterLim As Point3d
                If DstPtX4Lim1 > DstPtDecalC1Lim1 Then
                    PtAAjouterLim = Pt_Lg_X4_Lim2
                Else
                    PtAAjouterLim = Pt_Dst_L2_Lim2

                End If
                lim2.AddVertexAt(lim2.NumberOfVertices, New Point2d(PtAAjouterLim.X, PtAAjouterLim.Y), 0, 0, 0)
            End If

        End If

        Dst_Decal1 = Math.Abs(lim1.GetDistAtPoint(Pt_Dst_L1_Lim1) - lim1.GetDistAtPoint(Pt_Lg_X4_Lim1))
        Dst_Decal2 = Math.Abs(lim2.GetDistAtPoint(Pt_Dst_L2_Lim2) - lim2.GetDistAtPoint(Pt_Lg_X4_Lim2))

    End Sub
    ''' <summary>
    ''' Returns the crossing of the circle and lg whose closest point on Lim is nearer. ExtendThis
    ''' applies to the circle, so lg is used as drawn. Without exactly two crossings the default
    ''' Point3d is returned.
    ''' </summary>
    Private Function Sb_14_Pt_Inter(ByVal C_Dst_L As Circle, ByVal lg As Line, _
                            ByVal Lim As Polyline) As Point3d
        Dim PtInter As New Point3dCollection
        Dim IntPtrSup As New IntPtr()

        C_Dst_L.IntersectWith(lg, Intersect.ExtendThis, PtInter, IntPtrSup, Nothing)
        If PtInter.Count = 2 Then
            Dim Pt1 As Point3d = PtInter(0)
            Dim Pt2 As Point3d = PtInter(1)
            'determine pt inter de L1 le +proche de scurve du pl lim1
            Dim PtALim1 As Point3d = Lim.GetClosestPointTo(Pt1, True)
            ' Lim is a 500-unit side marker, so the comparison keeps the crossing on that marker's
            ' side.
            Dim PtALim2 As Point3d = Lim.GetClosestPointTo(Pt2, True)

            If PtALim1.DistanceTo(Pt1) < PtALim2.DistanceTo(Pt2) Then
                Return Pt1
            Else
                Return Pt2
            End If

        End If

    End Function
    ''' <summary>
    ''' Draws L2 from the origin at angle PenteVCAng and L3 from the PolarPoint result at angle
    ''' penteLgFlLim toward (−Dst_decal1, 0), then returns the distance from the origin to where the
    ''' two lines meet, both extended. With Dst_decal1 zero, L3 passes through the origin, so the
    ''' result is 0. Parallel lines give the default point and therefore also 0.
    ''' </summary>
    Private Function CalculPente(ByVal Dst_decal1 As Double, ByVal PenteVCAng As Double, ByVal penteLgFlLim As Double) As Double

        Dim Pt0 As Point3d = Point3d.Origin
        Dim Pt1 As New Point3d(-Dst_decal1, 0, 0)

        Dim L1 As New Line(Pt0, Pt1)

        ' 10000 sets the length of the construction rays; L3's direction depends on it together
        ' with Dst_decal1.
        Dim PtA As Point3d = Ces_Trigonométrique.PolarPoint(Pt0, PenteVCAng, 10000)
        Dim L2 As New Line(Pt0, PtA)


        PtA = Ces_Trigonométrique.PolarPoint(Pt0, penteLgFlLim, 10000)
        Dim L3 As New Line(PtA, L1.EndPoint)

        Dim PtB As Point3d = Me.Intersection(L2, L3, Intersect.ExtendBoth)

        Dim dst As Double = PtB.DistanceTo(Pt0)

        Return dst

    End Function
    ''' <summary>
    ''' Intersects C3 with C_Dst and ranks the two crossings by the positions of their projections
    ''' along lim: PtinterL1 is the further one and PtinterL2 the nearer. Avant True takes the
    ''' further crossing when the X4 point lies further along lim than the Lg_Rad point, and the
    ''' nearer otherwise; Avant False swaps this. A near-zero C3 radius returns PtInter, and any
    ''' other failure returns the default Point3d.
    ''' </summary>
    Private Function InterC3_C_Dst(ByVal C3 As Circle, ByVal C_Dst As Circle, ByVal lim As Polyline,
                                   ByVal Pt_Lg_X4_lim As Point3d, ByVal pt_Dst_l1_lim As Point3d, ByVal PtInter As Point3d, ByVal Avant As Boolean) As Point3d

        Dim Pt_C3_CL As Point3d
        Dim PtInterCllct As New Point3dCollection()
        Dim ptrInter As IntPtr = New IntPtr()
        C3.IntersectWith(C_Dst, Intersect.ExtendThis, PtInterCllct, ptrInter, Nothing)
        ' Two crossings and a non-zero radius are both required before ranking.
        If Not ((PtInterCllct.Count <> 2) Or ((C3.Radius < Ces_Tolérence.EqualPoint) And (C3.Radius > -Ces_Tolérence.EqualPoint))) Then
            Dim PtInterCl1 As Point3d = PtInterCllct(0)
            Dim PtInterCl2 As Point3d = PtInterCllct(1)
            Dim PtProcheLim_PtCl1 As Point3d = lim.GetClosestPointTo(PtInterCl1, True)
            Dim PtProcheLim_PtCl2 As Point3d = lim.GetClosestPointTo(PtInterCl2, True)
            Dim DstPtCl1Lim As Double = lim.GetDistAtPoint(PtProcheLim_PtCl1)
            Dim DstPtCl2Lim As Double = lim.GetDistAtPoint(PtProcheLim_PtCl2)
            Dim PtinterL1 As Point3d
            Dim PtinterL2 As Point3d
            If DstPtCl1Lim > DstPtCl2Lim Then
                PtinterL2 = PtInterCl2
                PtinterL1 = PtInterCl1
            Else
                PtinterL2 = PtInterCl1
                PtinterL1 = PtInterCl2
            End If

            Dim DstPtX3Lim As Double = lim.GetDistAtPoint(Pt_Lg_X4_lim)
            Dim DstPt_dst_l1_lim As Double = lim.GetDistAtPoint(pt_Dst_l1_lim)
            If Avant Then
                If DstPtX3Lim > DstPt_dst_l1_lim Then
                    Pt_C3_CL = PtinterL1
                Else
                    Pt_C3_CL = PtinterL2
                End If
            Else
                If DstPtX3Lim > DstPt_dst_l1_lim Then
                    Pt_C3_CL = PtinterL2
                Else
                    Pt_C3_CL = PtinterL1
                End If
            End If

        ElseIf (C3.Radius < Ces_Tolérence.EqualPoint) And (C3.Radius > -Ces_Tolérence.EqualPoint) Then
            ' A zero contact radius means the contact point is the centre itself.
            Pt_C3_CL = PtInter

        End If
        Return Pt_C3_CL
    End Function
    ''' <summary>
    ''' Returns the X3 line offset by Debord toward whichever side's start lies nearer Pt_X3, which
    ''' receives Pt1 or Pt11 here; the Object result is assigned to a Line field.
    ''' </summary>
    Private Function Sb_19_LgD(ByRef Lg_Foul As Polyline, ByVal LgSupMarVdNm_X3 As Line,
                               ByVal Pt_X3 As Point3d, ByVal Debord As Double)

        LgSupMarVdNm_X3 = Me.DécalVer(LgSupMarVdNm_X3, Debord, Pt_X3)

        Return LgSupMarVdNm_X3

    End Function
    ''' <summary>
    ''' Intersects the extended line with PL and returns the hit nearest Pt_Proche; a single hit is
    ''' returned directly. With no hit the result is Nothing, which becomes the default Point3d when
    ''' assigned. Example: hits at distances 3 and 8 return the one at 3.
    ''' </summary>
    Private Function Intersection_Pt_plus_Proche(ByVal Lg As Line, ByVal PL As Polyline,
                               ByVal Pt_Proche As Point3d)

        Dim PtsIntersect As New Point3dCollection()
        Dim ptrr As IntPtr = New IntPtr()

        Lg.IntersectWith(PL, Intersect.ExtendThis, PtsIntersect, ptrr, Nothing)
        If PtsIntersect.Count > 0 Then
            If PtsIntersect.Count = 1 Then
                Return PtsIntersect(0)
            Else
                Dim ListOrder As New SortedDictionary(Of Double, Point3d)
                For Each pt As Point3d In PtsIntersect
                    Dim Dst As Double = pt.DistanceTo(Pt_Proche)
                    ' SortedDictionary keys are the distances, so two hits at exactly the same
                    ' distance would make Add throw an ArgumentException.
                    ListOrder.Add(Dst, pt)
                Next
                Return ListOrder.ElementAtOrDefault(0).Value

            End If
        End If

    End Function

End Class
