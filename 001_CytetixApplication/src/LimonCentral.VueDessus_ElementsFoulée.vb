' Reads parameters and curves from a LISP result buffer, splits the LgFoul curve into numbered
' elements and builds the drawing pieces that depend on them. LitResultBuffer must run first,
' because it fills ColParams, LgFoul, IDLgFoul, PtClicVD and SelMarchVueDessus, which the other
' methods read. CalculElemLFFoul fills ColElLFfoul under keys 0, 1, 2 and so on.
' Dessine_Raidisseur and Dessine_Gabarit_Roulage then walk those keys and attach polylines to each
' ArcFl. Dessine_Vue_Dessus clones the selected curves, turns them and moves them into place.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Cytetix.Ces_Geometrie.Ces_Trigonométrique

Partial Public Class LimonCentral

#Region "Variables Private"

    '-Variables-Dessin-
#End Region

#Region "Dessine Vue de Dessus"
    ''' <summary>
    ''' Works only on clones gathered in dbColMarchLgfoul; they are turned and moved here but never
    ''' appended to a block table record.
    ''' </summary>
    Private Sub Dessine_Vue_Dessus()

        'Creation des courbes constituants la vue de dessus
        For Each selobjet As FenceSelectedObject In Me.SelMarchVueDessus
            Dim dbobjet As DBObject = Me.Trans.GetObject(selobjet.ObjectId, OpenMode.ForRead)
            If TypeOf dbobjet Is Curve Then
                Dim cur As Curve = DirectCast(dbobjet.Clone(), Curve)
                Me.dbColMarchLgfoul.Add(cur)
            End If
        Next
        ' The LgFoul clone joins the same collection, so it is turned and moved together with the
        ' selected curves.
        Foul = DirectCast(LgFoul.Clone(), Curve)
        dbColMarchLgfoul.Add(Foul)

        Dim PtAppliRotation As Point2d
        Dim Angle As Double
        ' If the first segment is an arc, Angle stays 0 and PtAppliRotation stays at the origin,
        ' so the rotation below becomes a quarter turn about (0,0).
        If TypeOf LgFoul Is Polyline Then
            Dim Polyfou As Polyline = DirectCast(Foul, Polyline)
            Select Case Polyfou.GetSegmentType(0)
                Case SegmentType.Line
                    Dim Ligne As LineSegment2d = Polyfou.GetLineSegment2dAt(0)
                    Dim Pt1 As Point2d = Ligne.StartPoint
                    Dim Pt2 As Point2d = Ligne.EndPoint
                    PtAppliRotation = Ligne.StartPoint
                    Angle = LineAngle(Pt1, Pt2)
            End Select
        End If

        For Each Cur3 As DBObject In dbColMarchLgfoul
            If TypeOf Cur3 Is Curve Then
                Dim Cur4 As Curve = DirectCast(Cur3, Curve)
                ' Turning by PI/2 - Angle makes the first segment point along +Y; for example,
                ' Angle = 0 gives a quarter turn counter-clockwise about its start point.
                Cur4.TransformBy(Matrix3d.Rotation(Math.PI / 2 - Angle, Vector3d.ZAxis, New Point3d(PtAppliRotation.X, PtAppliRotation.Y, 0)))
            End If
        Next

        Dim LigneSouMarc As Line = Trans.GetObject(Lg_Sol_ID, OpenMode.ForRead)
        ' Extents are taken after the rotation, so the width and midpoint below belong to the
        ' turned set.
        Dim Rectang2d As Extents3d = Calcul_Encombrement_Collection_Entity(dbColMarchLgfoul)
        Dim PtA As Point3d = LigneSouMarc.EndPoint
        Dim PtB As Point3d = Lg_SousMarches.EndPoint
        Dim LgDistCalcul As New Line(PtA, PtB)
        Dim PtDeplacVD As Point3d = Calcul_Pt_Milieu(LgDistCalcul.GeometricExtents)
        Dim EncombI As Point3d = Calcul_Pt_HautGauche(Rectang2d)
        Dim EncombS As Point3d = Calcul_Pt_HautDroit(Rectang2d)
        Dim Encombr As Double = Math.Abs(EncombI.X - EncombS.X)
        ' Target point: the midpoint of the segment joining the two end points, pushed right by
        ' the set's width plus 1000 so the set does not overlap the other views.
        PtDeplacVD = New Point3d(PtDeplacVD.X + Encombr + 1000, PtDeplacVD.Y, PtDeplacVD.Z)
        Dim PtDeplace As Point3d = Calcul_Pt_Milieu(Rectang2d)
        ' Moving by this vector puts the centre of the extents onto the target point.
        Dim VecDeplac As Vector3d = PtDeplace.GetVectorTo(PtDeplacVD)
        For Each Cur5 As DBObject In dbColMarchLgfoul
            If TypeOf Cur5 Is Curve Then
                Dim curb As Curve = DirectCast(Cur5, Curve)
                curb.TransformBy(Matrix3d.Displacement(VecDeplac))
            End If
        Next
    End Sub

    ''' <summary>
    ''' CInt rounds each coordinate to the nearest integer, with ties going to the even value,
    ''' before the angle is taken, so sub-unit offsets are lost; for example, (0.4, 0) to (10, 0.4)
    ''' gives an angle of 0.
    ''' </summary>
    Private Function LineAngle(ByVal P1 As Point2d, ByVal P2 As Point2d) As Double
        Dim iXp1, iYp1, iXp2, iYp2 As Integer

        iXp1 = CInt(P1.X)
        iYp1 = CInt(P1.Y)
        iXp2 = CInt(P2.X)
        iYp2 = CInt(P2.Y)

        Return LineAngle(iXp1, iYp1, iXp2, iYp2)
    End Function
    Private Function LineAngle(ByVal P1x As Integer, ByVal P1y As Integer, ByVal P2x As Integer, ByVal P2y As Integer) As Double
        ' Atan2 returns a value from -PI to PI; (0,0) to (10,10) gives PI/4, and two equal points
        ' give 0.
        Return Math.Atan2(CDbl(P2y - P1y), _
                          CDbl(P2x - P1x))
    End Function
#End Region

#Region "Fonction Permettant le Calcu de la liste des elements constituants la ligne de foulée"

    Private Sub Dessine_Raidisseur()
        Dim Angle As Double
        ' CalculElemLFFoul stores elements under keys 0 to Count-1, so i walks those keys; Nothing
        ' entries fail the TypeOf test and are skipped.
        For i As Integer = 0 To ColElLFfoul.Count - 1
            If TypeOf ColElLFfoul(i) Is ArcFl Then
                Dim ElemArcFl As ArcFl = DirectCast(ColElLFfoul(i), ArcFl)
                Dim Epaisse_Jeu_raid As Double = ColParams("S_LIM_JEURAID")
                Dim Prof_Lg_raid As Double = 0
                Dim DroiteGab_Inf_HorEp As New Line(ElemArcFl.Pt_Amorce_00_BG, ElemArcFl.Pt_Amorce_00_BD)
                Dim DroiteArc_Int_VerPrlAxe As New Line(ElemArcFl.Pt_Amorce_00_BG, ElemArcFl.Pt_Amorce_00_HG)
                ' The BG-HG edge is offset by the plate thickness Ep_Tole; the sign picks the
                ' side, and only the first offset curve is used.
                Dim CollCurSup As DBObjectCollection = DroiteArc_Int_VerPrlAxe.GetOffsetCurves(-Ep_Tole)
                Dim DroiteArc_Sup_VerPrlAxe As Line = DirectCast(CollCurSup(0), Line)
                Dim PtInterSuppRaid As Point3d
                Dim Ptinter As IntPtr
                Dim Macroptr As IntPtr
                Dim CollPtInterSuppRaid As New Point3dCollection
                ' ExtendBoth intersects the infinite lines, so a point is found even when the
                ' segments do not reach each other; only the first point is kept.
                DroiteGab_Inf_HorEp.IntersectWith(DroiteArc_Sup_VerPrlAxe, Intersect.ExtendBoth, CollPtInterSuppRaid, Ptinter, Macroptr)
                If CollPtInterSuppRaid.Count > 0 Then
                    PtInterSuppRaid = CollPtInterSuppRaid(0)
                End If
                Dim Long_SuPMar_Raid As Double = DroiteArc_Sup_VerPrlAxe.GetDistAtPoint(PtInterSuppRaid)
                ' The stiffener length is what remains of the offset edge past the intersection,
                ' minus the S_LIM_JEURAID clearance.
                Dim Lg_Raid As Double = DroiteArc_Sup_VerPrlAxe.Length - Long_SuPMar_Raid - Epaisse_Jeu_raid
                ' With Prof_Lg_raid at 0, a depth of 100 and Ep_Tole of 5 give Pr_Raid = 90,
                ' leaving one plate thickness on each side.
                Dim Pr_Raid As Double = Me.Prof_Lg - (2 * Ep_Tole + Prof_Lg_raid)
                Dim Lg_Gab As Double = ColParams("S_GAB_LG")
                Dim Ht_Gab As Double = ColParams("S_GAB_HT")
                ' The start corner sits Lg_Gab + 100 left of and Ht_Gab below Pt_Ins_Gab_10; the
                ' rectangle then goes up, left and back down, and Closed adds the last side.
                Dim PtRaidi_HD_Ext As New Point2d(ElemArcFl.Pt_Ins_Gab_10.X - (Lg_Gab + 100), ElemArcFl.Pt_Ins_Gab_10.Y - Ht_Gab)
                Dim PL_Raidi As New Polyline()
                PL_Raidi.AddVertexAt(PL_Raidi.NumberOfVertices, PtRaidi_HD_Ext, 0.0, 0.0, 0.0)
                'Point 01
                PtRaidi_HD_Ext = PtRaidi_HD_Ext + New Vector2d(0.0, Lg_Raid)
                PL_Raidi.AddVertexAt(PL_Raidi.NumberOfVertices, PtRaidi_HD_Ext, 0.0, 0.0, 0.0)
                'Point 02
                PtRaidi_HD_Ext = PtRaidi_HD_Ext - New Vector2d(Pr_Raid, 0.0)
                PL_Raidi.AddVertexAt(PL_Raidi.NumberOfVertices, PtRaidi_HD_Ext, 0.0, 0.0, 0.0)
                'Point 03
                PtRaidi_HD_Ext = PtRaidi_HD_Ext - New Vector2d(0.0, Lg_Raid)
                PL_Raidi.AddVertexAt(PL_Raidi.NumberOfVertices, PtRaidi_HD_Ext, 0.0, 0.0, 0.0)
                PL_Raidi.Closed = True
                ElemArcFl.Raid_PL = PL_Raidi
                ' Rounding up and dividing by Raid_Coef gives the stiffener count; for example,
                ' 90.2 rounds up to 91, and with Raid_Coef 10 that gives 9.1, which CInt turns
                ' into 9.
                Angle = Math.Ceiling(ConvertionRadianDegre(ElemArcFl.Ent.TotalAngle))
                Angle = Math.Round(Angle, 8, MidpointRounding.AwayFromZero)
                ElemArcFl.Raid_NB = CInt(Angle / Raid_Coef)
                ' Writes the updated element back under the same key.
                ColElLFfoul.Item(i) = ElemArcFl
                ' The polyline must be both appended to the record and registered with the
                ' transaction to be committed.
                Me.BlcTabRec.AppendEntity(PL_Raidi)
                Me.Trans.AddNewlyCreatedDBObject(PL_Raidi, True)
            End If
        Next
    End Sub

    Private Sub Dessine_Gabarit_Roulage()
        Dim LascurExt As Double
        Dim AngleCde As Double
        Dim Lgth_Gabar As Double
        Dim Ht_Gabar As Double
        ' Each ArcFl gets two templates of the same outline from the same Pt_base2d: Pl1 matches
        ' the offset10 radius and Pl2 matches the Offset01 radius.
        For i As Integer = 0 To ColElLFfoul.Count - 1
            If TypeOf ColElLFfoul(i) Is ArcFl Then
                Dim ElemArcFl As ArcFl = DirectCast(ColElLFfoul(i), ArcFl)
                Dim Pl1 As New Polyline
                Dim Pl2 As New Polyline
                Lgth_Gabar = ColParams("S_GAB_LG")
                Ht_Gabar = ColParams("S_GAB_HT")
                Dim Pt As Point2d = Pt_base2d
                Pl1.AddVertexAt(Pl1.NumberOfVertices, Pt, 0, 0, 0)
                Pt = Pt - New Vector2d(0, Ht_Gabar)
                Pl1.AddVertexAt(Pl1.NumberOfVertices, Pt, 0, 0, 0)
                Pt = Pt - New Vector2d(Lgth_Gabar, 0)
                Pl1.AddVertexAt(Pl1.NumberOfVertices, Pt, 0, 0, 0)
                Pt = Pt + New Vector2d(0, Ht_Gabar)
                ' Central angle of an arc whose chord is the template length; for length 1000 and
                ' radius 1000, Asin(0.5) = PI/6, so AngleCde = PI/3. A length above the diameter
                ' makes Asin return NaN.
                AngleCde = 2 * Math.Asin(Lgth_Gabar / (2 * ElemArcFl.offset10.Radius))
                ' The bulge is tan(angle/4), so the example gives about 0.268; the minus sign
                ' makes the closing segment, from the last vertex back to the first, bend
                ' clockwise.
                LascurExt = Math.Tan(AngleCde * 0.25)
                Pl1.AddVertexAt(Pl1.NumberOfVertices, Pt, -LascurExt, 0.0, 0.0)
                Pl1.Closed = True
                Me.BlcTabRec.AppendEntity(Pl1)
                Me.Trans.AddNewlyCreatedDBObject(Pl1, True)

                Pt = Pt_base2d
                Pl2.AddVertexAt(Pl2.NumberOfVertices, Pt, 0, 0, 0)
                Pt = Pt - New Vector2d(0, Ht_Gabar)
                Pl2.AddVertexAt(Pl2.NumberOfVertices, Pt, 0, 0, 0)
                Pt = Pt - New Vector2d(Lgth_Gabar, 0)
                Pl2.AddVertexAt(Pl2.NumberOfVertices, Pt, 0, 0, 0)
                Pt = Pt + New Vector2d(0, Ht_Gabar)
                AngleCde = 2 * Math.Asin(Lgth_Gabar / (2 * ElemArcFl.Offset01.Radius))
                LascurExt = Math.Tan(AngleCde * 0.25)
                Pl2.AddVertexAt(Pl2.NumberOfVertices, Pt, -LascurExt, 0.0, 0.0)
                Pl2.Closed = True
                Me.BlcTabRec.AppendEntity(Pl2)
                Me.Trans.AddNewlyCreatedDBObject(Pl2, True)

                ElemArcFl.Gab_RoulageExt = Pl1
                ElemArcFl.Gab_RoulageInt = Pl2
                ColElLFfoul.Item(i) = ElemArcFl
            End If
        Next
    End Sub

    Private Sub LitResultBuffer(ByVal Rb As ResultBuffer)
        Dim ValTyp As TypedValue()
        ' Parameter keys start at index 3, and each key/value entry takes four slots: the key is
        ' checked at index 3, 7, 11 and so on, and the ListEnd test looks at the slot just before
        ' it.
        Dim Index_RB As Integer = 3
        ValTyp = Rb.AsArray()
        If ValTyp(0).TypeCode = LispDataType.ListBegin Then
            While ValTyp(Index_RB - 1).TypeCode <> LispDataType.ListEnd
                Me.ColParams.Add(CStr(ValTyp(Index_RB).Value), ValTyp(Index_RB + 1).Value)
                Index_RB += 4
            End While
            ' After the ListEnd, the remaining values sit at fixed offsets from the position where
            ' the loop stopped.
            Me.IDLgFoul = ValTyp(Index_RB + 2).Value
            Me.PtClicVD = ValTyp(Index_RB + 3).Value
            Me.SelMarchVueDessus = ValTyp(Index_RB + 5).Value
            Dim CrbLgFoul As Curve = Trans.GetObject(IDLgFoul, OpenMode.ForRead)
            If TypeOf CrbLgFoul Is Polyline2d Then
                Dim PlinA As New Polyline
                Dim Plin2d As Polyline2d = CrbLgFoul
                ' ConvertFrom needs the old polyline open for write; with False it builds a new
                ' lightweight polyline and the old entity keeps its ObjectId.
                Plin2d.UpgradeOpen()
                PlinA.ConvertFrom(Plin2d, False)
                Me.LgFoul = PlinA
            Else
                ' Any curve that is neither a Polyline2d nor a Polyline makes this cast throw
                ' InvalidCastException.
                Me.LgFoul = DirectCast(CrbLgFoul, Polyline)
            End If
        End If
    End Sub

    Public Function CalculElemLFFoul() As ResultBuffer
        Dim Index_RB As Integer = 3
        Dim Num_Ordre As Integer = 0
        Dim IdMarchePrec As ObjectId
        Dim Elem As Object
        Dim IdDerniereMarche As ObjectId
        Dim Num_Marche As Integer
        Dim PosX As Double
        ' Without a nonzero Giron and a ColLgFlPtsOrdo, nothing is added and the method still
        ' returns Nothing.
        If Giron <> 0 AndAlso ColLgFlPtsOrdo <> Nothing Then
            Index_RB = 0
            For Each ElemDb As DBObject In LfFoulExplode
                ' Runs for each exploded curve before the element is built; the IdDerniereMarche,
                ' PosX and Num_Marche values it leaves are copied into the element.
                CalculLastMarche(DirectCast(ElemDb, Curve), IdDerniereMarche, PosX, Index_RB, Num_Ordre, Num_Marche, IdMarchePrec)
                If TypeOf ElemDb Is Line Then
                    Dim Ligne As Line = DirectCast(ElemDb, Line)
                    Elem = New LgFl
                    Elem.TypeEl = "LINE"
                    Elem.NumOrdre = Num_Ordre
                    Elem.Ent = Ligne
                    Elem.Longueur = Ligne.Length
                    Elem.PointDebut = Ligne.StartPoint
                    Elem.PointFin = Ligne.EndPoint
                    Elem.DerniereMarche = IdDerniereMarche
                    Elem.X = PosX
                    Elem.NumMarche = Num_Marche
                    IdMarchePrec = IdDerniereMarche
                ElseIf TypeOf ElemDb Is Arc Then
                    Dim ArcEl As Arc = DirectCast(ElemDb, Arc)
                    Elem = New ArcFl
                    Elem.TypeEl = "ARC"
                    Elem.NumOrdre = Num_Ordre
                    Elem.Ent = ArcEl
                    Elem.Longueur = ArcEl.Length
                    Elem.PointCentre = ArcEl.Center
                    Elem.PointDebut = ArcEl.StartPoint
                    Elem.PointFin = ArcEl.EndPoint
                    Elem.DerniereMarche = IdDerniereMarche
                    Elem.X = PosX
                    Elem.NumMarche = Num_Marche
                    IdMarchePrec = IdDerniereMarche
                Else
                    ' Curves that are neither lines nor arcs are still stored, as Nothing, so the
                    ' Num_Ordre keys stay consecutive.
                    Elem = Nothing
                End If
                Index_RB += 2
                ' Num_Ordre is the key, which lets the other methods reach each element by index
                ' from 0.
                ColElLFfoul.Add(Num_Ordre, Elem)
                Num_Ordre += 1
            Next
        End If
        Return Nothing
    End Function

#End Region

End Class
