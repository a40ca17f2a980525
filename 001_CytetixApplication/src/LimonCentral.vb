' Builds a stair stringer drawing in the active document's model space from the parameters and
' selections decoded out of a ResultBuffer, then lets the user place the whole result with a jig.
' Everything runs inside the constructor, in one transaction that every method reads through the
' shared Trans field. The selected steps are sorted by where they cross the walking-line polyline.
' That sorted order then drives the tread depth (giron), the section-view steps, their supports
' and the unfolded supports, in that order. TriMarche must therefore run before any method that
' reads ColMarchesTrie. Nothing is committed unless the jig returns a point.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Cytetix.Ces_Geometrie
Imports System.Math
Imports <xmlns:cui="http://www.autodesk.com/autocad/customUserInterface/1.1">

Partial Public Class LimonCentral

#Region "Déclaration des variables"

    ''' <summary>
    ''' Shared by every method of the class; it is only valid inside the constructor's Using block,
    ''' so these methods must not be called after the constructor returns.
    ''' </summary>
    Private Trans As Transaction
    Private Doc As Document
    Private DataBd As Database
    Private TransManager As TransactionManager
    Private Ed As Editor

    Private blcTab As BlockTable
    Private BlcTabRec As BlockTableRecord

    Private IDLgFoul As ObjectId 'Déclara de la ligne foulée, et de la manipulation a 1 ou 2 marchess
    Private PtClicVD As Point3d
    Private SelMarchVueDessus As SelectionSet
    Private LgFoul As Polyline
    Private LfFoulExplode As DBObjectCollection

    Private Giron As Double
    Private NbMarche As Integer
    Private ColElLFfoul As Dictionary(Of Integer, Object)
    Private NbTotSeg As Integer

    Private ColLgFlPtsOrdo As Point3dCollection

    Private ColParams As Dictionary(Of String, Object) 'COLLECTION DES PARAMETRES,  VIENT DE LA BASE DE DONNEE
    Private Col_Elem_Fl As DictionaryEntry

    Private Prof_Ht As Double
    Private Prof_Lg As Double
    Private Ep_Tole As Double
    Private Pt_Base As Point3d 'point definissant le sommet du dessin limon de marche position fonction du besoin de l'utilisateur
    Private Pt_base2d As Point2d
    Private Pt_Fin As Point3d

    Private HTSsMcSol As Double

    Private Platine_Basse_VD As Polyline 'Géométrie platine pour vue de dessus
    Private Platine_Basse_EL As Polyline
    Private Platine_Haute_VD As Polyline
    Private Platine_Haute_EL As Polyline

    Private Plt_Bas_PT_Usi1, Plt_Bas_PT_Usi2, Plt_Bas_PT_Usi3, Plt_Bas_PT_Usi4 As Point3d
    Private Plt_Hte_PT_Usi1, Plt_Hte_PT_Usi2, Plt_Hte_PT_Usi3, Plt_Hte_PT_Usi4 As Point3d
    Private Pt_Fin_Lim_Plt_Ht, Pt_Fin_Lim_Plt_Bs As Point3d

    Private Std_Pt_HautMil_El, Std_Pt_Haut_VD As Point3d
    Private Std_Pt_BasMil_El, Std_Pt_Bas_VD As Point3d

    Private Poly_Marches_ID As ObjectId
    Private Lg_SousMarches As Line
    Private Lg_SousMarchesJEU_ID As ObjectId
    Private Lg_Sol_ID As ObjectId
    Private Lg_Sol_JEU_ID As ObjectId

    Private Txt_Raid_Nb, Txt_Raid As Point3d
    Private Txt_Gab_Int, Txt_Gab_Ext As Point3d
    Private Txt_Lim_EXT, Txt_Lim_INT As Point3d
    Private Txt_Lim_SUP, Txt_Lim_INF As Point3d

    Private Pt_Gauche_Pour_Text As Double
    ''' <summary>
    ''' Keys are distances along the walking line from its start, so enumeration goes from the step
    ''' nearest that start to the farthest.
    ''' </summary>
    Private ColMarchesTrie As SortedDictionary(Of Double, ObjectId)

    Private Col_Jig As DBObjectCollection

    Private colVD As Dictionary(Of Point3d, Point3d) 'Collection pour déterminer les marches visibles

    Private dbColMarchLgfoul As DBObjectCollection 'Triée,pour déterminer en premier les marches "du bas"

    Private Foul As Curve 'Ligne de foulée

    Private Raid_Coef As Long 'Degrés de tournant par raidisseur

    ''' <summary>
    ''' Stays Nothing unless the insertion jig returns OK; callers must test for that before reading
    ''' it.
    ''' </summary>
    Property RetourRB As ResultBuffer
        Get
            Return _RetourRB
        End Get
        Set(ByVal value As ResultBuffer)
            _RetourRB = value
        End Set
    End Property
    Private _RetourRB As ResultBuffer

    Private Hauteur_Marche As Double 'Selon la mesure entre les sommets platines de marches

    Private ColSupportDep As SortedDictionary(Of Double, Ces_SupportMarcheDépliée)
    Private Presentation_ColMarchLgfoul As Polyline
    Private Presentation_Lg As Line

#End Region

#Region "Constructeur"

    ''' <summary>
    ''' The sequence matters: parameters first, then the sorted steps, then the tread depth and step
    ''' count, then every drawing routine built on them, and the jig last of all. If the jig is
    ''' cancelled, the Using block disposes the transaction without committing it, so AutoCAD aborts
    ''' it and nothing drawn here stays in the database.
    ''' </summary>
    Public Sub New(ByVal Rb As ResultBuffer)
        ColParams = New Dictionary(Of String, Object)
        ColElLFfoul = New Dictionary(Of Integer, Object)
        dbColMarchLgfoul = New DBObjectCollection
        colVD = New Dictionary(Of Point3d, Point3d)
        Col_Jig = New DBObjectCollection

        Doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        DataBd = Doc.Database
        Ed = Doc.Editor
        TransManager = DataBd.TransactionManager
        Trans = TransManager.StartTransaction()
        Using Trans
            blcTab = Trans.GetObject(DataBd.BlockTableId, OpenMode.ForRead)
            BlcTabRec = Trans.GetObject(blcTab(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            'Paramètres, ligne de foulée et marches de la vue de dessus
            LitResultBuffer(Rb)
            Prof_Ht = ColParams("S_LIM_PROF_HT")
            Prof_Lg = ColParams("S_LIM_PROF_LG")
            Ep_Tole = ColParams("S_LIM_EP_TOLE")
            Raid_Coef = ColParams("S_LIM_RAID_COEF")
            Hauteur_Marche = ColParams("S_LIM_HT_MAR")

            ' The exploded segments are only counted here; the walking line itself is left
            ' untouched.
            LfFoulExplode = New DBObjectCollection
            LgFoul.Explode(LfFoulExplode)
            NbTotSeg = LfFoulExplode.Count
            TriMarche(SelMarchVueDessus, LgFoul)
            CalculGiron(SelMarchVueDessus, LgFoul, Trans)
            CalculNBMarche()

            'Développé du limon
            Pt_Base = Point3d.Origin
            Pt_base2d = New Point2d(Pt_Base.X, Pt_Base.Y)
            Lg_SousMarches = Dessine_Ligne_Sous_Marches(Trans, BlcTabRec, NbMarche, Pt_Base, Giron, ColParams)
            Pt_Fin = Lg_SousMarches.EndPoint
            Poly_Marches_ID = Dessine_Marches()
            Lg_Sol_ID = Dessine_Ligne_Sol(Trans, BlcTabRec, Pt_Base, Pt_Fin)
            Lg_Sol_JEU_ID = Dessine_Ligne_Sol_JEU(Trans, BlcTabRec, ColParams, Trans.GetObject(Lg_Sol_ID, OpenMode.ForRead))
            Lg_SousMarchesJEU_ID = Dessine_Ligne_Sous_Marches_Jeu(Trans, BlcTabRec, Pt_Base, ColParams, Lg_SousMarches)

            ColLgFlPtsOrdo = OrdonnePoint()
            CalculElemLFFoul()
            DessinLgChangeDirection()
            CalculToles()
            Dessine_Platine_Basse()
            ' A flag value of 1 requests an upper plate. Any other value leaves Platine_Haute_EL
            ' and Platine_Haute_VD at Nothing, which the jig loop below allows for. Both branches
            ' read Pt_Fin_Lim_Plt_Ht and Pt_Fin_Lim_Plt_Bs, so these must hold their values by
            ' this point.
            If ColParams("S_FIX_PLT_HT_FLG-2") = 1 Then
                Dessine_Platine_Haute()
            Else
                'Sans platine haute : points standard, au milieu du haut du limon et à droite de la vue de dessus
                Std_Pt_HautMil_El = New Point3d(Pt_Fin_Lim_Plt_Ht.X, (Pt_Fin_Lim_Plt_Ht.Y + Pt_Fin_Lim_Plt_Bs.Y) / 2, Pt_Fin_Lim_Plt_Ht.Z)
                ' The offset Prof_Lg + 300 is the same one Dessine_Platine_Haute applies to the
                ' plan-view plate, so the standard point lands where that plate would have been.
                Std_Pt_Haut_VD = Std_Pt_HautMil_El + New Vector3d(Prof_Lg + 300, 0, 0)
            End If
            Dessine_Raidisseur()
            Dessine_Gabarit_Roulage()
            Dim ExtMaxLimExt, ExtMaxJoueSup, ExtMaxLimInt, ExtMaxJoueInf, ExtMaxRaid, ExtMaxGabExt, ExtMaxGabInt As Double
            CalculEmcombreAllObject(ExtMaxLimExt, ExtMaxJoueSup, ExtMaxLimInt, ExtMaxJoueInf, ExtMaxRaid, ExtMaxGabExt, ExtMaxGabInt)
            DeplaceToles(ExtMaxLimExt, ExtMaxJoueSup, ExtMaxLimInt, ExtMaxJoueInf, ExtMaxRaid, ExtMaxGabExt, ExtMaxGabInt)

            'Vue de dessus, marches en coupe et supports dépliés
            Dessine_Vue_Dessus()
            ' The three builders are chained: section steps, then their supports against the
            ' under-step clearance line, then the unfolded supports, all keyed by the same
            ' walking-line distances.
            ColSupportDep = GestSupportDéplié(GestSupportVC(GestMarchesVC(), Trans.GetObject(Lg_SousMarchesJEU_ID, OpenMode.ForRead)))
            PlaceTourneSupportDéplié(ColSupportDep)

            'Insertion : le jig montre les courbes que DeplaceRetourne déplace
            For Each Id As ObjectId In {Lg_Sol_ID, Lg_Sol_JEU_ID, Lg_SousMarchesJEU_ID, Poly_Marches_ID}
                Col_Jig.Add(Trans.GetObject(Id, OpenMode.ForRead))
            Next
            For Each Pl As Polyline In {Platine_Basse_EL, Platine_Basse_VD, Platine_Haute_EL, Platine_Haute_VD}
                If Pl IsNot Nothing Then Col_Jig.Add(Pl)
            Next
            ' Elem is typed Object, so Lg_Fin and the curve members below are resolved late, at
            ' run time; only ArcFl elements contribute their template, sheet and stiffener curves.
            For Each Elem As Object In ColElLFfoul.Values
                Col_Jig.Add(Trans.GetObject(Elem.Lg_Fin, OpenMode.ForRead))
                If TypeOf Elem Is ArcFl Then
                    For Each Cur As Curve In {Elem.Gab_RoulageExt, Elem.Gab_RoulageInt, Elem.ToleInf, Elem.ToleSup, Elem.Pl_00, Elem.PL_10, Elem.Raid_PL,
                                              Elem.offset10_LG_DR_Dep, Elem.offset10_LG_GC_Dep, Elem.offset00_LG_DR_Dep, Elem.offset00_LG_GC_Dep}
                        Col_Jig.Add(Cur)
                    Next
                End If
            Next
            For Each Cur As Curve In dbColMarchLgfoul
                ' The walking line itself is left out of the preview.
                If Not Foul.Equals(Cur) Then Col_Jig.Add(Cur)
            Next
            For Each Support As Ces_SupportMarcheDépliée In ColSupportDep.Values
                ' Landing supports have no unfolded plate, which matches PlaceTourneSupportDéplié
                ' skipping them when it lays the plates out.
                If Support.Ordre <> Ordre.Palier Then Col_Jig.Add(Support.Pl_Sup_Dépliée)
                Col_Jig.Add(Support.Pl_MarcheVC)
            Next

            Dim Res As PromptPointResult = New Ces_DrawJig_Insertion(Col_Jig).StartJig()
            If Res.Status = PromptStatus.OK Then
                RetourRB = DeplaceRetourne(Res.Value)
                Trans.Commit()
            End If
        End Using
    End Sub

#End Region

#Region "Vue en coupe, traitement en partie profil"

#Region "Fonctions"

    ''' <summary>
    ''' Returns the largest Dépassé among the steps. It gives 0 when the collection is empty or when
    ''' every value is zero or negative.
    ''' </summary>
    Private Function Calcul_Dst_Défavorable(ByRef ColMarchesVC As SortedDictionary(Of Double, Ces_MarcheVueCoupe))
        Dim Dst_D As Double = 0.0
        For Each marche As Ces_MarcheVueCoupe In ColMarchesVC.Values
            If Dst_D < marche.Dépassé Then Dst_D = marche.Dépassé
        Next
        Return Dst_D
    End Function

    'Tri des marches de la sélection en fonction de la distance à l'origine de la ligne
    Private Sub TriMarche(ByVal SelMarch As SelectionSet, ByVal LgFl As Curve)
        Dim ColMarchesTrieTmp As New SortedDictionary(Of Double, ObjectId)
        Dim dstDecalage As Double
        Dim PointCol As New Point3dCollection
        Dim GSun, GSub As New IntPtr
        Dim Entite_Marche As Curve
        ' Each step gets as its key its nearest crossing with the line, measured as distance along
        ' the line.
        For Each Mch As FenceSelectedObject In SelMarch
            PointCol = New Point3dCollection
            GSun = Nothing
            GSub = Nothing
            Entite_Marche = Trans.GetObject(Mch.ObjectId, OpenMode.ForRead)
            LgFl.IntersectWith(Entite_Marche, Intersect.OnBothOperands, PointCol, GSun, GSub)
            ' A step that never crosses the line keeps PositiveInfinity as its key. Two steps with
            ' equal keys, two non-crossing ones included, make Add throw on the duplicate.
            dstDecalage = Double.PositiveInfinity
            Dim Pt As Point3d
            For Each Pt In PointCol
                If LgFl.GetDistAtPoint(Pt) < dstDecalage Then dstDecalage = LgFl.GetDistAtPoint(Pt)
            Next
            ColMarchesTrieTmp.Add(dstDecalage, Mch.ObjectId)
        Next
        ColMarchesTrie = ColMarchesTrieTmp
    End Sub

    ''' <summary>
    ''' Wraps each sorted step in a section-view object and keeps the distance key. The order test
    ''' checks Dernier first, so a single step is tagged Dernier; with 3 steps the tags are Premier,
    ''' Intermédiaire, Dernier.
    ''' </summary>
    Private Function GestMarchesVC() As SortedDictionary(Of Double, Ces_MarcheVueCoupe)
        Dim ColMarchesVC As New SortedDictionary(Of Double, Ces_MarcheVueCoupe)
        For Compteur As Integer = 0 To ColMarchesTrie.Count - 1
            ' ElementAtOrDefault walks the sorted dictionary in ascending key order, so Compteur
            ' matches the step's rank along the walking line.
            Dim ObjtId As ObjectId = ColMarchesTrie.ElementAtOrDefault(Compteur).Value
            Dim Curv As Curve = Trans.GetObject(ObjtId, OpenMode.ForRead)
            Dim ObjetVC2 As Ces_MarcheVueCoupe
            Dim Pos As Ordre

            If Compteur = (ColMarchesTrie.Count - 1) Then
                Pos = Ordre.Dernier
            ElseIf Compteur = 0 Then
                Pos = Ordre.Premier
            Else
                Pos = Ordre.Intermédiaire
            End If

            ObjetVC2 = New Ces_MarcheVueCoupe(Compteur, Hauteur_Marche, Giron, Lg_SousMarches, LgFoul, ColParams("S_LIM_DIST_DES_MAR"), Curv, Pos, NbMarche)
            ColMarchesVC.Add(ColMarchesTrie.ElementAtOrDefault(Compteur).Key, ObjetVC2)
        Next

        Return ColMarchesVC
    End Function

    ''' <summary>
    ''' Loops over ColMarchesTrie's count and keys. ColMarcheVC must therefore hold the same keys in
    ''' the same order, which GestMarchesVC guarantees.
    ''' </summary>
    Private Function GestSupportVC(ByRef ColMarcheVC As SortedDictionary(Of Double, Ces_MarcheVueCoupe), ByVal Lg_SousM As Line)
        Dim ColMvc As New SortedDictionary(Of Double, Ces_SupportMarcheCoupe)
        For Cpt As Integer = 0 To ColMarchesTrie.Count - 1
            Dim ObjtVC As Ces_MarcheVueCoupe = ColMarcheVC.ElementAtOrDefault(Cpt).Value
            Dim ObjtVC2 As Ces_SupportMarcheCoupe
            ObjtVC2 = New Ces_SupportMarcheCoupe(ObjtVC, ColParams("X1"), ColParams("X2"), ColParams("FI"), ColParams("EP_SMP"), ColParams("R"), Lg_SousM)
            ColMvc.Add(ColMarchesTrie.ElementAtOrDefault(Cpt).Key, ObjtVC2)
        Next
        Return ColMvc
    End Function

    Private Function GestSupportDéplié(ByRef McVueCoupe As SortedDictionary(Of Double, Ces_SupportMarcheCoupe)) As SortedDictionary(Of Double, Ces_SupportMarcheDépliée)
        Dim McD As New SortedDictionary(Of Double, Ces_SupportMarcheDépliée)

        For Cpt As Integer = 0 To ColMarchesTrie.Count - 1
            Dim McVC As Ces_SupportMarcheCoupe = McVueCoupe.ElementAtOrDefault(Cpt).Value
            ' The unfolded width is the profile length minus RSL on each side; for example Prof_Lg
            ' 200 and RSL 5 give 190.
            Dim McD2 As New Ces_SupportMarcheDépliée(McVC, Prof_Lg - (ColParams("RSL") * 2), ColParams("LARG_SUP_G"), _
                                                     ColParams("LARG_SUP_D"), ColParams("D"))
            McD.Add(ColMarchesTrie.ElementAtOrDefault(Cpt).Key, McD2)
        Next

        Return McD
    End Function

    ''' <summary>
    ''' Lines the unfolded support plates up left to right below the drawing. The first plate's
    ''' top-left corner goes to (0, -1500), and each following one starts 100 to the right of the
    ''' previous plate's top-right corner. For example, a 250-wide plate placed at X 0 puts the next
    ''' one at X 350.
    ''' </summary>
    Private Sub PlaceTourneSupportDéplié(ByRef ColMcDeplier As SortedDictionary(Of Double, Ces_SupportMarcheDépliée))
        Dim PtStart As New Point3d(0, -1500, 0)
        Dim Depl As New Vector3d(100, 0, 0)
        For Each McDp As Ces_SupportMarcheDépliée In ColMcDeplier.Values
            If McDp.Ordre <> Ordre.Palier Then
                Dim PlSup As Polyline = McDp.Pl_Sup_Dépliée
                Dim Pt_HG As Point3d = Ces_Trigonométrique.Calcul_Pt_HautGauche(PlSup.GeometricExtents)
                Dim DeplP As Matrix3d = Matrix3d.Displacement(Pt_HG.GetVectorTo(PtStart))
                McDp.DéplaceElémentsSupportDéplié(DeplP)

                PtStart = Ces_Trigonométrique.Calcul_Pt_HautDroit(PlSup.GeometricExtents) + Depl
            End If
        Next
    End Sub

    ''' <summary>
    ''' The tread depth is taken as the distance along the walking line, from its start, to the
    ''' second sorted step's nearest crossing. The first step is only type-checked.
    ''' </summary>
    Private Sub CalculGiron(ByVal SelMarch As SelectionSet, ByVal LgFl As Curve, ByRef TransGiron As Transaction)
        Try
            Dim ColPtsIntersect, Giron1 As New Point3dCollection
            Dim Gir As Point3d
            Dim GSun, GSub As New IntPtr
            Dim Marche0, Marche1 As DBObject

            'Liste contenant tous les points d'intersections sur toute les hypoténuses (sous marches).
            '   Par chaqu'un d'eux, on vérifiera que la distance de la ligne de foulée à cet intersection de la marche
            '   1 est inférieur à celle de la marche 2.
            Dim ColPtsIntersect2 As New Point3dCollection

            Dim id0 As ObjectId = ColMarchesTrie.ElementAtOrDefault(0).Value
            Marche0 = TransGiron.GetObject(id0, OpenMode.ForRead)

            Dim id1 As ObjectId = ColMarchesTrie.ElementAtOrDefault(1).Value
            Marche1 = TransGiron.GetObject(id1, OpenMode.ForRead)

            If TypeOf (Marche0) Is Curve And TypeOf (Marche1) Is Curve Then
                Dim Crb_Marche1 As Curve

                Crb_Marche1 = Marche1
                LgFl.IntersectWith(Crb_Marche1, Intersect.OnBothOperands, Giron1, GSun, GSub)
                ' Acts as a ceiling. If the second step never crosses the line, Giron stays
                ' 100000.
                Dim dstCurv As Double = 100000.0

                ' Projecting onto the curve before GetDistAtPoint keeps the distance on the line
                ' even if the intersection point is slightly off it. For example, crossings at 250
                ' and 900 along the line give Giron 250.
                For Each Gir In Giron1
                    'On renvoi dans cette boucle l'intersection entre la marche et la ligne de foulée lonque sa distance au départ de la courbe sera minimale.
                    Dim Pt_D As Double
                    Dim Pt_Proj As Point3d = LgFl.GetClosestPointTo(Gir, False)
                    Pt_D = LgFl.GetDistAtPoint(Pt_Proj)
                    If Pt_D < dstCurv Then dstCurv = Pt_D
                Next
                Me.Giron = dstCurv

            Else
                Me.Giron = 0.0
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' A runtime failure, or a non-curve step above, leaves Giron at 0, which every later
            ' use of Giron inherits.
            Me.Giron = 0.0
            Me.Ed.WriteMessage("Erreur Giron")
        End Try
    End Sub

#End Region

#End Region

#Region "Dessin/Vue de dessus"

#Region "Fonctions"

#Region "Platines"

#Region "Haute"

    ''' <summary>
    ''' Builds two in-memory polylines for the upper plate. The plan-view rectangle is centred on
    ''' the midpoint height at Pt_Fin_Lim_Plt_Ht's X and pushed right by Prof_Lg + 300. The
    ''' elevation rectangle is as thick as the plate and centred on the same point without that
    ''' shift.
    ''' </summary>
    Private Sub Dessine_Platine_Haute()

        Dim Y_Milieu As Double

        'Lecture des paramètres initiaux
        Dim HautPlatinHaute As Double = ColParams("S_FIX_PLT_HT-2")
        Dim LarPlatinHaute As Double = ColParams("S_FIX_PLT_LG-2")
        Dim EcartEntrePerçagePlatinHaute As Double = ColParams("S_FIX_PLT_ENTRPERC-2")
        Dim RayonPlatinHaute As Double = ColParams("S_FIX_PLT_RAY-2")
        Dim EpaisseurPlatinHaute As Double = ColParams("S_FIX_PLT_EP-2")

        '-----------Vue de dessus horizontale---------------

        Dim Pt_Fin_Rec_Haut, Pt_Fin_Rec_Bas As Point3d
        Dim Ptf3d As Point3d
        Dim PtH2d, PtF2d As Point2d
        Dim Vect, Depl As Vector3d

        Pt_Fin_Rec_Haut = Pt_Fin_Lim_Plt_Ht
        Pt_Fin_Rec_Bas = Pt_Fin_Lim_Plt_Bs

        'calcul pour alignage centré des platines
        If Pt_Fin_Rec_Haut.Y > Pt_Fin_Rec_Bas.Y Then
            ' Y_Milieu is the midpoint of the two Y values whichever is higher, e.g. 100 and 40
            ' give 70.
            Dim EcartHt As Double = Pt_Fin_Rec_Haut.Y - Pt_Fin_Rec_Bas.Y
            Y_Milieu = Pt_Fin_Rec_Bas.Y + (EcartHt / 2)
        Else
            Dim EcartHt As Double = Pt_Fin_Rec_Bas.Y - Pt_Fin_Rec_Haut.Y
            Y_Milieu = Pt_Fin_Rec_Haut.Y + (EcartHt / 2)
        End If

        'Point3d de la platine haute de vue de dessous, pour alignement 
        Ptf3d = New Point3d(Pt_Fin_Rec_Haut.X, Y_Milieu, Pt_Fin_Rec_Haut.Z)

        'Creation polyline platine haute de vue de dessous, pour alignement 
        Dim polyH As New Polyline 'Sert à aligner

        'Définition des dimensions de la platine haute
        polyH.AddVertexAt(polyH.NumberOfVertices, Pt_base2d, 0, 0, 0)
        PtF2d = New Point2d(Pt_base2d.X, (Pt_Base.Y) + HautPlatinHaute + (2 * EcartEntrePerçagePlatinHaute))
        polyH.AddVertexAt(polyH.NumberOfVertices, PtF2d, 0, 0, 0)
        PtF2d = New Point2d(PtF2d.X + LarPlatinHaute + (EcartEntrePerçagePlatinHaute * 2), PtF2d.Y)
        polyH.AddVertexAt(polyH.NumberOfVertices, PtF2d, 0, 0, 0)
        PtF2d = New Point2d(PtF2d.X, PtF2d.Y - ((HautPlatinHaute) + (2 * EcartEntrePerçagePlatinHaute)))
        polyH.AddVertexAt(polyH.NumberOfVertices, PtF2d, 0, 0, 0)
        polyH.Closed = True

        ' The extents centre is what gets aligned, so the move does not depend on which corner the
        ' rectangle was drawn from.
        Dim BBox As Autodesk.AutoCAD.DatabaseServices.Extents3d = polyH.GeometricExtents
        Dim Lg As Double = BBox.MaxPoint.X - BBox.MinPoint.X
        Dim Ht As Double = BBox.MaxPoint.Y - BBox.MinPoint.Y
        Dim Pt As Point3d = New Point3d(BBox.MinPoint.X + Lg / 2, BBox.MinPoint.Y + Ht / 2, 0)

        'Détermination du Vector de déplacement de la polyline pour alignement 
        Depl = New Vector3d(Prof_Lg + 300, 0, 0)
        ' First moves the centre onto Ptf3d, then adds the horizontal offset. With Prof_Lg 120,
        ' the plate ends 420 to the right of the aligned point.
        Vect = (Pt.GetVectorTo(Ptf3d)) + Depl

        'Traslation de la polyline haute
        polyH.TransformBy(Matrix3d.Displacement(Vect))
        Me.Platine_Haute_VD = polyH

        '------------------Platine de vue élévation coupe ----------------------

        Dim polyH2 As New Polyline

        ' The elevation plate has the plan height and thickness Ep. Its top sits half that height
        ' above Y_Milieu, so it is centred on Y_Milieu at the X of Pt_Fin_Rec_Haut, without the
        ' Depl shift.
        PtH2d = New Point2d(Ptf3d.X, Ptf3d.Y + ((HautPlatinHaute + (2 * (EcartEntrePerçagePlatinHaute))) / 2))
        polyH2.AddVertexAt(polyH2.NumberOfVertices, PtH2d, 0, 0, 0)

        ' Traced clockwise from the top-left corner: right by the thickness, down the full plate
        ' height, then back left, and Closed adds the last edge.
        PtH2d = New Point2d(PtH2d.X + EpaisseurPlatinHaute, PtH2d.Y)
        polyH2.AddVertexAt(polyH2.NumberOfVertices, PtH2d, 0, 0, 0)

        PtH2d = New Point2d(PtH2d.X, PtH2d.Y - (HautPlatinHaute + (2 * EcartEntrePerçagePlatinHaute)))
        polyH2.AddVertexAt(polyH2.NumberOfVertices, PtH2d, 0, 0, 0)

        PtH2d = New Point2d(PtH2d.X - EpaisseurPlatinHaute, PtH2d.Y)
        polyH2.AddVertexAt(polyH2.NumberOfVertices, PtH2d, 0, 0, 0)
        polyH2.Closed = True

        Me.Platine_Haute_EL = polyH2

    End Sub

#End Region

#End Region

#End Region

#End Region

End Class
