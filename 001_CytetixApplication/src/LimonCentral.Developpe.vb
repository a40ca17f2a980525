' Computes the corner points of the segments of a stair profile and draws its helper geometry: a
' lowered ground line, the under-step clearance line and the stepped outline polyline.
' Calcul_Insertion_Courbe and Calcul_Insertion_Droit intersect a previous line with the shared
' clearance line (Lg_SousMarchesJEU_ID) and with an end line to get the top corners. They then
' offset the top edge by Prof_Ht to get the bottom corners, writing every result back into the
' structure passed in. OrdonnePoint chains the exploded walking-line pieces into a list of points
' in travel order. CalculLastMarche reads an ordered point list (ColLgFlPtsOrdo) to tell which end
' of a walking-line segment connects, then picks the step crossing farthest along it. Most methods
' read shared class state (Trans, BlcTabRec, ColParams, Pt_Base, Giron, NbMarche and the step
' selections), so that state must be set before they are called.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.Math
Imports Cytetix.Ces_Geometrie
Partial Public Class LimonCentral

#Region "Recherche des limites droitte de la courbe"
    ''' <summary>
    ''' Fills the HG, HD, BG and BD corners of a curved segment, then the top-right and bottom-right
    ''' points for four horizontal offsets. Each corner is set only while each successive
    ''' intersection yields exactly one point; otherwise that corner and all later ones keep
    ''' whatever the structure already held, and those values still feed the offset part below. The
    ''' structure is changed in place and also returned.
    ''' </summary>
    Public Function Calcul_Insertion_Courbe(ByRef StrSegCourbe As ArcFl, ByVal Lg_Prec As ObjectId) As ArcFl
        Dim Lg_Prec1 As Line = Trans.GetObject(Lg_Prec, OpenMode.ForRead)
        Dim Lg_SousMarches1 As Line = Trans.GetObject(Lg_SousMarchesJEU_ID, OpenMode.ForRead)
        Dim ColPointInter As New Point3dCollection
        Dim Ptint_HD, Pt_BD, Ptint_HG, Pt_BG As Point3d
        Dim Ptinter As IntPtr = New IntPtr(0)
        Dim Macroptr As IntPtr = New IntPtr(0)
        Dim Lg_OffSet_Der_Lg_Jeu_Haut As Line = Trans.GetObject(StrSegCourbe.Lg_Fin, OpenMode.ForRead)
        ' ExtendBoth treats both lines as infinite, so the top-left corner is where the two lines
        ' meet even if the drawn segments do not reach each other; parallel lines give no point
        ' and skip all four corners.
        Lg_Prec1.IntersectWith(Lg_SousMarches1, Intersect.ExtendBoth, ColPointInter, Ptinter, Macroptr)
        If ColPointInter.Count = 1 Then
            Ptint_HG = ColPointInter(0) : StrSegCourbe.Pt_HG = ColPointInter(0)
            ColPointInter = New Point3dCollection
            ' Extended both ways like the others, so Pt_HD is found even where the under-steps
            ' line stops short of the end line.
            Lg_SousMarches1.IntersectWith(Lg_OffSet_Der_Lg_Jeu_Haut, Intersect.ExtendBoth, ColPointInter, Ptinter, Macroptr)
            If ColPointInter.Count = 1 Then
                Ptint_HD = ColPointInter(0) : StrSegCourbe.Pt_HD = ColPointInter(0)
                Dim Lg_Decal_Lg_Haut As New Line(Ptint_HG, Ptint_HD)
                ' The top edge HG-HD is copied at distance Prof_Ht to the side set by the negative
                ' sign, and only the first offset curve is used; its crossings with the previous
                ' line and the end line give the bottom-left and bottom-right corners.
                Dim tObjC As DBObjectCollection = Lg_Decal_Lg_Haut.GetOffsetCurves(-Prof_Ht)
                Dim Lg_Decal_Lg_Haut1 As Line = tObjC(0)
                ColPointInter = New Point3dCollection
                Lg_Decal_Lg_Haut1.IntersectWith(Lg_Prec1, Intersect.ExtendBoth, ColPointInter, Ptinter, Macroptr)
                If ColPointInter.Count = 1 Then
                    Pt_BG = ColPointInter(0) : StrSegCourbe.Pt_BG = ColPointInter(0)
                    ColPointInter = New Point3dCollection
                    Lg_Decal_Lg_Haut1.IntersectWith(Lg_OffSet_Der_Lg_Jeu_Haut, Intersect.ExtendBoth, ColPointInter, Ptinter, Macroptr)
                    If ColPointInter.Count = 1 Then
                        Pt_BD = ColPointInter(0) : StrSegCourbe.Pt_BD = ColPointInter(0)
                    End If
                End If
            End If
        End If
        Dim ColPointInter2 As New Point3dCollection
        Dim Ptinter2 As IntPtr = New IntPtr(0)
        Dim Macroptr2 As IntPtr = New IntPtr(0)
        Dim Lg_Horiz As New Line
        ' Points straight down (negative Y) by the right-hand height HD-BD, so each offset bottom
        ' point sits vertically below its top point. Example: HD at Y 500 and BD at Y 380 give
        ' (0,-120,0).
        Dim Vect_Hauteur As New Vector3d(0, -StrSegCourbe.Pt_BD.DistanceTo(StrSegCourbe.Pt_HD), 0)
        Dim Lg_Prec2 As Line = Trans.GetObject(Lg_Prec, OpenMode.ForRead)
        ' Each of the four lines is Lg_Prec shifted along X by its offsetXX_Lg value and keeps
        ' Lg_Prec's slope; a value of zero gives a line lying on Lg_Prec.
        Dim Vect11 As New Vector3d(StrSegCourbe.offset11_Lg, 0, 0)
        Dim Lg_Offset11 As New Line(Lg_Prec2.StartPoint + Vect11, Lg_Prec2.EndPoint + Vect11)
        Dim Vect10 As New Vector3d(StrSegCourbe.offset10_Lg, 0, 0)
        Dim Lg_Offset10 As New Line(Lg_Prec2.StartPoint + Vect10, Lg_Prec2.EndPoint + Vect10)
        Dim Vect00 As New Vector3d(StrSegCourbe.offset00_Lg, 0, 0)
        Dim Lg_Offset00 As New Line(Lg_Prec2.StartPoint + Vect00, Lg_Prec2.EndPoint + Vect00)
        Dim Vect01 As New Vector3d(StrSegCourbe.offset01_Lg, 0, 0)
        Dim Lg_Offset01 As New Line(Lg_Prec2.StartPoint + Vect01, Lg_Prec2.EndPoint + Vect01)
        ColPointInter2 = New Point3dCollection
        ' The point finally kept comes from the horizontal through Pt_HD below. Indexing (0) here
        ' still needs at least one crossing, so an offset line parallel to the clearance line
        ' raises an error.
        Lg_Offset11.IntersectWith(Lg_SousMarches1, Intersect.ExtendBoth, ColPointInter2, Ptinter2, Macroptr2)
        StrSegCourbe.offset11_Pt_HD = ColPointInter2(0)
        ' Because the intersection uses ExtendBoth, Lg_Horiz only fixes a horizontal through
        ' Pt_HD, and its length does not limit where the offset line is met. Example: Pt_HD
        ' (1000,500) gives offset11_Pt_HD at Y 500 on the shifted line, and offset11_Pt_BD 120
        ' lower with the vector above.
        Lg_Horiz.StartPoint = StrSegCourbe.Pt_HD
        Lg_Horiz.EndPoint = StrSegCourbe.Pt_HD + Vect11
        ColPointInter2 = New Point3dCollection
        Lg_Horiz.IntersectWith(Lg_Offset11, Intersect.ExtendBoth, ColPointInter2, Ptinter2, Macroptr2)
        StrSegCourbe.offset11_Pt_HD = ColPointInter2(0)
        StrSegCourbe.offset11_Pt_BD = StrSegCourbe.offset11_Pt_HD + Vect_Hauteur
        ColPointInter2 = New Point3dCollection
        Lg_Offset10.IntersectWith(Lg_SousMarches1, Intersect.ExtendBoth, ColPointInter2, Ptinter2, Macroptr2)
        StrSegCourbe.offset10_Pt_HD = ColPointInter2(0)
        Lg_Horiz.StartPoint = StrSegCourbe.Pt_HD
        Lg_Horiz.EndPoint = StrSegCourbe.Pt_HD + Vect10
        ColPointInter2 = New Point3dCollection
        Lg_Horiz.IntersectWith(Lg_Offset10, Intersect.ExtendBoth, ColPointInter2, Ptinter2, Macroptr2)
        StrSegCourbe.offset10_Pt_HD = ColPointInter2(0)
        StrSegCourbe.offset10_Pt_BD = StrSegCourbe.offset10_Pt_HD + Vect_Hauteur
        ColPointInter2 = New Point3dCollection
        Lg_Offset00.IntersectWith(Lg_SousMarches1, Intersect.ExtendBoth, ColPointInter2, Ptinter2, Macroptr2)
        StrSegCourbe.offset00_Pt_HD = ColPointInter2(0)
        Lg_Horiz.StartPoint = StrSegCourbe.Pt_HD
        Lg_Horiz.EndPoint = StrSegCourbe.Pt_HD + Vect11
        ColPointInter2 = New Point3dCollection
        Lg_Horiz.IntersectWith(Lg_Offset00, Intersect.ExtendBoth, ColPointInter2, Ptinter2, Macroptr2)
        StrSegCourbe.offset00_Pt_HD = ColPointInter2(0)
        StrSegCourbe.offset00_Pt_BD = StrSegCourbe.offset00_Pt_HD + Vect_Hauteur
        ColPointInter2 = New Point3dCollection
        Lg_Offset01.IntersectWith(Lg_SousMarches1, Intersect.ExtendBoth, ColPointInter2, Ptinter2, Macroptr2)
        StrSegCourbe.offset01_Pt_HD = ColPointInter2(0)
        Lg_Horiz.StartPoint = StrSegCourbe.Pt_HD
        Lg_Horiz.EndPoint = StrSegCourbe.Pt_HD + Vect11
        ColPointInter2 = New Point3dCollection
        Lg_Horiz.IntersectWith(Lg_Offset01, Intersect.ExtendBoth, ColPointInter2, Ptinter2, Macroptr2)
        StrSegCourbe.offset01_Pt_HD = ColPointInter2(0)
        StrSegCourbe.offset01_Pt_BD = StrSegCourbe.offset01_Pt_HD + Vect_Hauteur
        Return StrSegCourbe
    End Function
#End Region

#Region "Recherche des limites droite du droit"
    ''' <summary>
    ''' Runs the same top and bottom corner search as for a curved segment, without the offset
    ''' points. For Ordre.Dernier the end line is the in-memory OffSet_Der_Lg_Jeu_Haut held by the
    ''' structure rather than the database line Lg_Fin, so that line must be set before the call.
    ''' </summary>
    Public Function Calcul_Insertion_Droit(ByRef StrSegDroit As LgFl, ByRef Lg_Prec As ObjectId, ByVal Type As Ordre) As LgFl
        Dim Lg_Prec1 As Line = Trans.GetObject(Lg_Prec, OpenMode.ForRead)
        Dim Lg_SousMarches1 As Line = Trans.GetObject(Lg_SousMarchesJEU_ID, OpenMode.ForRead)
        Dim ColPointInter As New Point3dCollection
        Dim Ptint_HD, Pt_BD, Ptint_HG, Pt_BG As Point3d
        Dim Ptinter As IntPtr = New IntPtr(0)
        Dim Macroptr As IntPtr = New IntPtr(0)
        Lg_Prec1.IntersectWith(Lg_SousMarches1, Intersect.ExtendBoth, ColPointInter, Ptinter, Macroptr)
        If ColPointInter.Count = 1 Then
            Ptint_HG = ColPointInter(0) : StrSegDroit.Pt_HG = ColPointInter(0)
            ColPointInter = New Point3dCollection
            Dim Lg_OffSet_Der_Lg_Jeu_Haut As Line

            If Type = Cytetix.Application.LimonCentral.Ordre.Dernier Then
                Lg_OffSet_Der_Lg_Jeu_Haut = StrSegDroit.OffSet_Der_Lg_Jeu_Haut
            Else
                Lg_OffSet_Der_Lg_Jeu_Haut = Trans.GetObject(StrSegDroit.Lg_Fin, OpenMode.ForRead)
            End If

            Lg_SousMarches1.IntersectWith(Lg_OffSet_Der_Lg_Jeu_Haut, Intersect.ExtendBoth, ColPointInter, Ptinter, Macroptr)
            If ColPointInter.Count = 1 Then
                Ptint_HD = ColPointInter(0) : StrSegDroit.Pt_HD = ColPointInter(0)
                Dim Lg_Decal_Lg_Haut As New Line(Ptint_HG, Ptint_HD)
                Dim tObjC As DBObjectCollection = Lg_Decal_Lg_Haut.GetOffsetCurves(-Prof_Ht)
                Dim Lg_Decal_Lg_Haut1 As Line = tObjC(0)
                ColPointInter = New Point3dCollection
                Lg_Decal_Lg_Haut1.IntersectWith(Lg_Prec1, Intersect.ExtendBoth, ColPointInter, Ptinter, Macroptr)
                If ColPointInter.Count = 1 Then
                    Pt_BG = ColPointInter(0) : StrSegDroit.Pt_BG = ColPointInter(0)
                    ColPointInter = New Point3dCollection
                    Lg_Decal_Lg_Haut1.IntersectWith(Lg_OffSet_Der_Lg_Jeu_Haut, Intersect.ExtendBoth, ColPointInter, Ptinter, Macroptr)
                    If ColPointInter.Count = 1 Then
                        Pt_BD = ColPointInter(0) : StrSegDroit.Pt_BD = ColPointInter(0)
                    End If
                End If
            End If
        End If
        Return StrSegDroit
    End Function
#End Region


    'Dessin de la ligne sol.
    Public Function Dessine_Ligne_Sol_JEU(ByRef Trans As Transaction, ByRef BlcTabRec As BlockTableRecord, ColParams As Dictionary(Of String, Object), Lg_Sol As Line) As ObjectId
        ' Moves a copy of the ground line down by S_LIM_GARD_SOL and leaves the original as is.
        ' Example: a ground line at Y 0 with S_LIM_GARD_SOL 50 gives a copy at Y -50. The copy is
        ' appended to BlcTabRec, which must be open for write, and is registered with Trans; it
        ' becomes permanent only when the caller commits.
        Dim translat As Vector3d = New Vector3d(0, -ColParams("S_LIM_GARD_SOL"), 0)
        Dim PointTransfo As Point3d = Lg_Sol.StartPoint
        Dim NewLigne As New Line(PointTransfo.TransformBy(Matrix3d.Displacement(translat)), Lg_Sol.EndPoint.TransformBy(Matrix3d.Displacement(translat)))
        BlcTabRec.AppendEntity(NewLigne)
        Trans.AddNewlyCreatedDBObject(NewLigne, True)
        Return NewLigne.ObjectId
    End Function

    'Dessin d'un ligne à partir d'un point pourvoir créer les marches avec une profondeur zéro.
    Public Function Dessine_Ligne_Sol(ByRef Trans As Transaction, ByRef BlcTabRec As BlockTableRecord, Pt_Base As Point3d, Pt_Fin As Point3d) As ObjectId
        Dim PointDepart As Point3d = Pt_Base
        ' The end point keeps Pt_Fin's X but takes Pt_Base's Y and a Z of 0, giving a horizontal
        ' line. Example: base (0,200,0) and fin (900,350,0) give a line to (900,200,0).
        Dim PointArrivée As Point3d = New Point3d(Pt_Fin.X, Pt_Base.Y, 0)
        Dim NewLigne As New Line(PointDepart, PointArrivée)
        BlcTabRec.AppendEntity(NewLigne)
        Trans.AddNewlyCreatedDBObject(NewLigne, True)
        Return NewLigne.ObjectId
    End Function
    'Création de la ligne du jeu sous-marche.
    Public Function Dessine_Ligne_Sous_Marches_Jeu(ByRef Trans As Transaction, ByRef BlcTabRec As BlockTableRecord, ByVal Pt_Base As Point3d, colparams As Dictionary(Of String, Object), ByRef Lg_SousMarche As Line) As ObjectId
        ' Subtracting a positive Y vector lowers both ends of the copy by S_LIM_JEU. Example: an
        ' under-step line from (0,0) to (1000,720) with S_LIM_JEU 20 becomes (0,-20) to
        ' (1000,700).
        Dim Translat As New Vector3d(0, colparams("S_LIM_JEU"), 0)
        Dim PointDepart As Point3d = Lg_SousMarche.StartPoint
        Dim NewLigne As New Line(PointDepart.Subtract(Translat), Lg_SousMarche.EndPoint.Subtract(Translat))
        BlcTabRec.AppendEntity(NewLigne)
        Trans.AddNewlyCreatedDBObject(NewLigne, True)
        Return NewLigne.ObjectId
    End Function


    'Dessin de la ligne sous les Marches.
    Public Function Dessine_Ligne_Sous_Marches(ByRef Trans As Transaction, ByRef BlcTabRec As BlockTableRecord, ByVal NbMarche As Integer, ByVal Pt_Base As Point3d, ByVal Giron As Double, colparams As Dictionary(Of String, Object)) As Line
        ' One step moves Giron along X and S_LIM_DIST_DES_MAR along Y, and NbMarche times that
        ' vector gives the end point. Example: Giron 250, riser 180 and 4 steps from (0,0) end at
        ' (1000,720). The line is returned without being appended to any block.
        Dim VectMarche As New Vector3d(Giron, colparams("S_LIM_DIST_DES_MAR"), 0)
        Dim PointArrivée As Point3d = Pt_Base.Add(VectMarche * NbMarche)
        Dim NewLigne As New Line(Pt_Base, PointArrivée)
        Return NewLigne
    End Function

    'Dessin des Marches
    Public Function Dessine_Marches() As ObjectId
        ' Builds the step outline as one polyline from the shared Pt_Base. Each step adds a
        ' vertical riser vertex, then a horizontal tread vertex, so NbMarche steps give
        ' 2*NbMarche+1 vertices. Example: NbMarche 2, riser 180 and Giron 250 from (0,0) give
        ' (0,0),(0,180),(250,180),(250,360),(500,360). Bulge and widths are passed as Nothing,
        ' which is zero, so every segment is straight.
        Dim LigneRetour As New Polyline
        Dim Point As Point2d = New Point2d(Pt_Base.X, Pt_Base.Y)
        LigneRetour.AddVertexAt(0, Point, Nothing, Nothing, Nothing)

        For i = 1 To NbMarche
            Point = New Point2d(Point.X, Point.Y + ColParams("S_LIM_DIST_DES_MAR"))
            LigneRetour.AddVertexAt(LigneRetour.NumberOfVertices, Point, Nothing, Nothing, Nothing)
            Point = New Point2d(Point.X + Giron, Point.Y)
            LigneRetour.AddVertexAt(LigneRetour.NumberOfVertices, Point, Nothing, Nothing, Nothing)
        Next
        BlcTabRec.AppendEntity(LigneRetour)
        Trans.AddNewlyCreatedDBObject(LigneRetour, True)
        Return LigneRetour.ObjectId
    End Function
    Private Sub CalculNBMarche()
        ' The selector is the constant 2, so neither case runs and NbMarche ends up equal to the
        ' number of fence-selected objects in SelMarchVueDessus.
        Dim NbMarche1 As Integer = SelMarchVueDessus.Count

        Select Case 2
            Case 3
                NbMarche1 = NbMarche1 - 1
            Case 1
                NbMarche1 = NbMarche1 + 1
        End Select
        NbMarche = NbMarche1
    End Sub

    ''' <summary>
    ''' Walks LfFoulExplode in collection order from LgFoul's start point and emits two points per
    ''' Line or Arc. A pair is swapped when the piece's start does not match the current chain end;
    ''' a piece touching neither end is still added reversed, and the chain continues from its
    ''' start. Other entity types are skipped, and each shared joint appears twice. Example: pieces
    ''' (0,0)-(10,0) and (20,0)-(10,0) give (0,0),(10,0),(10,0),(20,0).
    ''' </summary>
    Private Function OrdonnePoint() As Point3dCollection
        Dim Colpoint As New Point3dCollection
        Dim Pt_FGO As Point3d = LgFoul.StartPoint
        Dim Pt_FDO As Point3d = LgFoul.EndPoint
        Dim PtTemp As Point3d = Pt_FGO
        For Each tLg As DBObject In LfFoulExplode
            If TypeOf tLg Is Line Then
                'Si cest une ligne.
                Dim Lg_Ligne As Line = tLg
                If Lg_Ligne.StartPoint = PtTemp Then
                    Colpoint.Add(Lg_Ligne.StartPoint)
                    Colpoint.Add(Lg_Ligne.EndPoint) : PtTemp = Lg_Ligne.EndPoint
                Else
                    Colpoint.Add(Lg_Ligne.EndPoint)
                    Colpoint.Add(Lg_Ligne.StartPoint) : PtTemp = Lg_Ligne.StartPoint
                End If
            ElseIf TypeOf tLg Is Arc Then
                Dim Larc As Arc = tLg
                If Larc.StartPoint = PtTemp Then
                    Colpoint.Add(Larc.StartPoint)
                    Colpoint.Add(Larc.EndPoint) : PtTemp = Larc.EndPoint
                Else
                    Colpoint.Add(Larc.EndPoint)
                    Colpoint.Add(Larc.StartPoint) : PtTemp = Larc.StartPoint
                End If
            End If
        Next
        Return Colpoint
    End Function

    ''' <summary>
    ''' Picks, among the steps in ColMarchesTrie, the one crossing LgFl farthest from the connecting
    ''' end, then sets X from that step's crossings as below. Point i of ColLgFlPtsOrdo decides the
    ''' connecting end: if it equals LgFl's start, distances are measured from the start, otherwise
    ''' from the end. MarchePrécédente can never be picked. The function returns True, leaving X
    ''' unchanged, when the picked step crosses LgFl zero times or more than twice.
    ''' </summary>
    Private Function CalculLastMarche(ByVal LgFl As Curve, ByRef LastMarche As ObjectId, ByRef X As Double, ByRef i As Integer, ByVal NumLg As Integer, _
                                      ByRef NumMarche As Integer, ByRef MarchePrécédente As ObjectId) As Boolean
        Dim x2 As Double = 0
        Dim InBoucleLg As Boolean = False
        Dim LfMarche As Curve
        Dim DistPoint As Point3d
        Dim Pt_connectDernier As Point3d = ColLgFlPtsOrdo.Item(i)
        NumMarche = 0
        Dim PointInterSection As New Point3dCollection
        Dim Ptinter As IntPtr
        Dim Macroptr As IntPtr
        Dim bConnectGauchTemp As Boolean
        If Pt_connectDernier = LgFl.StartPoint Then bConnectGauchTemp = True Else bConnectGauchTemp = False
        'Boucle pour trouver qui est la première et la dernière marche et quelle la plus loin.
        For Each MarcheId As ObjectId In ColMarchesTrie.Values()
            Dim Objet1 As DBObject = Trans.GetObject(MarcheId, OpenMode.ForRead)
            If TypeOf Objet1 Is Curve Then
                Dim LfMarche1 As Curve = Objet1
                PointInterSection = New Point3dCollection
                Ptinter = New IntPtr(0)
                ' OnBothOperands keeps only crossings inside both drawn curves, so a step that
                ' would meet LgFl only when extended is ignored.
                LgFl.IntersectWith(LfMarche1, Intersect.OnBothOperands, PointInterSection, Ptinter, Macroptr)
                If PointInterSection.Count > 0 Then
                    'Si PointInterSection  > 0 alors on teste si la distance au début de la ligne du foulage est plus lointaine.
                    Dim DistPoint1 As Double = 9999
                    Dim tDistPoint As Double
                    For Each pt As Point3d In PointInterSection
                        Dim ProjOnCurve As Point3d = LgFl.GetClosestPointTo(pt, False)
                        If bConnectGauchTemp = True Then
                            tDistPoint = LgFl.GetDistAtPoint(ProjOnCurve)
                        Else
                            tDistPoint = LgFl.GetDistAtPoint(LgFl.EndPoint) - LgFl.GetDistAtPoint(ProjOnCurve)
                        End If
                        If tDistPoint < DistPoint1 Then DistPoint1 = tDistPoint
                    Next
                    ' x2 is a running maximum starting at 0, so a step takes over LastMarche when
                    ' its distance is at least the best so far, and ties go to the later step.
                    ' NumMarche counts these takeovers, and meeting MarchePrécédente at or beyond
                    ' the best resets it to 0 without changing LastMarche. Example: distances 100,
                    ' 300, 250 leave the second step as LastMarche with NumMarche 2.
                    If DistPoint1 >= x2 Then
                        If MarchePrécédente.Equals(MarcheId) = False Then
                            NumMarche = NumMarche + 1
                            LastMarche = MarcheId
                            x2 = DistPoint1
                        Else
                            NumMarche = 0
                        End If
                    End If
                End If
            End If
        Next

        'Vérifie si c'est le dernier segment, si c'est la dernière marche tu fou Nummarche = nummarche + 1, et LastMarche égal <<Marchdecontractuelle>>
        If NumLg = NbTotSeg - 1 Then
            Dim MarcheDecontract As ObjectId = LastMarche
            ' With the selector fixed at 2, neither case runs, so LastMarche and NumMarche stay as
            ' the loop above left them.
            Select Case 2
                Case 3
                    NumMarche = 0
                    x2 = 0
                    For Each ObjectEnBoucle As FenceSelectedObject In SelMarchVueDessus
                        Dim Objet As DBObject = Trans.GetObject(ObjectEnBoucle.ObjectId, OpenMode.ForRead)
                        If Not Objet.ObjectId = MarcheDecontract Then
                            If TypeOf Objet Is Curve Then
                                Dim LfMarche1 As Curve = Objet
                                Dim PointInterSection1 As New Point3dCollection
                                Dim Ptinter1 As IntPtr = New IntPtr(0)
                                Dim Macroptr1 As IntPtr = New IntPtr(0)
                                LgFl.IntersectWith(LfMarche1, Intersect.OnBothOperands, PointInterSection1, Ptinter1, Macroptr1)
                                If PointInterSection1.Count > 0 Then
                                    Dim DistPoint2 As Double = 9999
                                    Dim tDistPoint1 As Double
                                    For Each pt As Point3d In PointInterSection1
                                        If bConnectGauchTemp = True Then
                                            tDistPoint1 = LgFl.GetDistAtPoint(pt)
                                        Else
                                            tDistPoint1 = LgFl.GetDistAtPoint(LgFl.EndPoint) - LgFl.GetDistAtPoint(pt)
                                        End If
                                        If tDistPoint1 < DistPoint2 Then DistPoint2 = tDistPoint1
                                    Next
                                    If DistPoint2 >= x2 Then
                                        NumMarche = NumMarche + 1
                                        LastMarche = ObjectEnBoucle.ObjectId
                                        x2 = DistPoint2
                                    End If
                                End If
                            End If
                        End If
                    Next
                Case 1
                    NumMarche = NumMarche + 1
            End Select
        End If
        'Récupère la distance par rapport à l'extrémité droite de la ligne du foulage.
        PointInterSection = New Point3dCollection
        Ptinter = New IntPtr(0)
        Macroptr = New IntPtr(0)
        ' LastMarche must hold a curve's id by now; if no step crossed LgFl it is still the
        ' caller's value, and opening a null id fails. The step is opened for write only to set
        ' colour index 6, which becomes permanent once Trans is committed.
        Dim Objet2 As DBObject = Trans.GetObject(LastMarche, OpenMode.ForWrite, False)
        LfMarche = Objet2
        LgFl.IntersectWith(LfMarche, Intersect.OnBothOperands, PointInterSection, Ptinter, Macroptr)
        LfMarche.ColorIndex = 6
        ' With two crossings, keep the one nearer the connecting end and return the length left to
        ' the other end. Example: length 1000 with crossings at 400 and 420 gives X=600 when
        ' connected at the start, and X=420 when connected at the end.
        If PointInterSection.Count = 2 Then
            Dim DistPtgchDeb, DistPtgchFin As Double
            DistPtgchDeb = LgFl.GetDistAtPoint(PointInterSection(0))
            DistPtgchFin = LgFl.GetDistAtPoint(PointInterSection(1))
            'Calcule l'intersection avec la marche maximale.
            If bConnectGauchTemp = True Then
                'Connexion à gauche.
                If DistPtgchDeb > DistPtgchFin Then
                    DistPtgchDeb = DistPtgchFin
                    DistPoint = PointInterSection(1)
                Else
                    DistPoint = PointInterSection(0)
                End If
                Dim LId As Double = LgFl.GetDistAtPoint(LgFl.EndPoint)

                X = Abs(LId - DistPtgchDeb)
            Else
                'Connexion à droite.
                X = Abs(Max(DistPtgchDeb, DistPtgchFin))
            End If
        ElseIf PointInterSection.Count = 1 Then
            ' With one crossing connected at the start, X is the length from the crossing to the
            ' end; connected at the end, X is the crossing's distance from the start. Example:
            ' length 1000 with a crossing at 400 gives X=600 or X=400.
            If bConnectGauchTemp = True Then
                Dim DistPtgchDeb As Double
                'Connexion à gauche.
                DistPtgchDeb = LgFl.GetDistAtPoint(PointInterSection(0))
                Dim LId As Double = LgFl.GetDistAtPoint(LgFl.EndPoint)
                X = Abs(LId - DistPtgchDeb)
            Else
                'Connexion à droite.
                X = Abs(LgFl.GetDistAtPoint(PointInterSection(0)))
            End If
        Else
            ' Zero or more than two crossings: the flag is returned as True, and X keeps its
            ' incoming value.
            InBoucleLg = True
        End If
        Return InBoucleLg
    End Function
End Class
