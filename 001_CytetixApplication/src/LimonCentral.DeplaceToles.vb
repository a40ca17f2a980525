' Arranges the polylines of each arc element in ColElLFfoul into horizontal rows.
' DessinLgChangeDirection walks the collection and adds up the step counts. It draws a vertical
' end line for each element and computes offset curves for each arc. CalculEmcombreAllObject
' measures, across every arc, the tallest Y extent of each of seven piece kinds and finds the left
' x used for labels. DeplaceToles uses those end lines and heights to stack each arc's pieces
' above a point midway between its end line and the previous element's, so that matching pieces of
' different arcs share the same rows.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors


Partial Public Class LimonCentral

    ''' <summary>
    ''' Stacks the seven polylines of each arc from the bottom up in this order: PL_10,
    ''' Gab_RoulageExt, Raid_PL, ToleSup, Pl_00, Gab_RoulageInt, ToleInf. Each row is as tall as the
    ''' ExtMax value given for that piece kind, and a 200-unit gap separates the rows. The heights
    ''' come from CalculEmcombreAllObject and the Lg_Fin end lines come from
    ''' DessinLgChangeDirection. The last three arguments are ByRef but are only read.
    ''' </summary>
    Private Sub DeplaceToles(ExtMaxLimExt As Double, ExtMaxJoueSup As Double, ExtMaxLimInt As Double, ExtMaxJoueInf As Double, ByRef ExtMaxRaid As Double, ByRef ExtMaxGabExt As Double, ByRef ExtMaxGabInt As Double)
        ' The vertical gap added between one row and the next.
        Dim MyDecalTextH_PL As New Vector3d(0, 200, 0)
        Dim MyDecalInsertBlocNB As Vector3d
        Dim MyVecteurTrans As Vector3d
        Dim MyDecalTextInitEXT As New Vector3d(0, 0, 0)
        ' The raid insert point is placed 20 units to the left of the left-middle point of
        ' Raid_PL.
        MyDecalInsertBlocNB = New Vector3d(-20, 0, 0)

        For i As Integer = 0 To ColElLFfoul.Count - 1
            If TypeOf (ColElLFfoul.Item(i)) Is ArcFl Then
                Dim MyArc As ArcFl = ColElLFfoul.Item(i)
                Dim L_JEU_INF As Polyline = MyArc.ToleInf
                Dim L_REV As Polyline = MyArc.Pl_00
                Dim PL_JEU_SUP As Polyline = MyArc.ToleSup
                Dim Polyline_Sup As Polyline = MyArc.PL_10
                Dim Raid_PL As Polyline = MyArc.Raid_PL
                Dim Gab_RoulageExt As Polyline = MyArc.Gab_RoulageExt
                Dim Gab_RoulageInt As Polyline = MyArc.Gab_RoulageInt
                Dim Poly_Marches As Polyline = Trans.GetObject(Poly_Marches_ID, OpenMode.ForRead)
                Dim Marche_Lg_Fin As Line = Trans.GetObject(MyArc.Lg_Fin, OpenMode.ForRead)
                ' The target x lies midway between this arc's end line and the end line of the
                ' element before it. For example, end lines at x = 1000 and x = 1500 give dx = 250
                ' and x = 1250. Y comes from this line's EndPoint, which DessinLgChangeDirection
                ' places at Pt_Fin.Y.
                Dim Marche_Lg_Fin_Avant As Line = Trans.GetObject(ColElLFfoul.Item(i - 1).Lg_fin, OpenMode.ForRead)
                Dim dx As Double = Marche_Lg_Fin.EndPoint.X - Marche_Lg_Fin_Avant.EndPoint.X
                dx = dx / 2
                Dim x As Double = Marche_Lg_Fin_Avant.EndPoint.X + dx
                Dim y As Double = Marche_Lg_Fin.EndPoint.Y
                Dim Pt_Cible As New Point3d(x, y, Marche_Lg_Fin.EndPoint.Z)
                Dim MyVecteurTrans2 As Vector3d
                Dim Pt_Centre_BORD As Point3d
                Dim Pt_centre As Point3d
                Dim Pt_centre2 As Point3d
                Dim Pt_centre3 As Point3d
                Dim Pt_centre4 As Point3d
                Dim Pt_centre_SUP As Point3d
                Dim Pt_centre_INT As Point3d
                Dim Pt_centre_INF As Point3d

                'Limon exterieur
                Pt_centre = Calcul_Pt_Milieu(Polyline_Sup.GeometricExtents)
                ' Each piece is moved twice. First its extents centre is brought onto Pt_Cible.
                ' Then the whole piece is lifted by the running offset so that its centre sits in
                ' the middle of its row.
                MyVecteurTrans2 = Pt_centre.GetVectorTo(Pt_Cible)
                Polyline_Sup.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                ' The two offset lines get the same two moves as PL_10, so they keep their
                ' position relative to it.
                MyArc.offset10_LG_DR_Dep.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                MyArc.offset10_LG_GC_Dep.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                Pt_centre = Calcul_Pt_Milieu(Polyline_Sup.GeometricExtents)
                ' This point is half the row height above the recentred centre. The vector from
                ' Pt_Cible to it is (0, ExtMaxLimExt/2) plus any Z difference, because
                ' Calcul_Pt_Milieu always returns Z = 0.
                Pt_Centre_BORD = New Point3d(Pt_centre.X, Pt_centre.Y + ExtMaxLimExt / 2, 0) ' Ramene au centre !
                ' This is a plain assignment, not an addition, so the running offset starts again
                ' for each arc.
                MyVecteurTrans = Pt_Cible.GetVectorTo(Pt_Centre_BORD)
                Polyline_Sup.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                MyArc.offset10_LG_DR_Dep.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                MyArc.offset10_LG_GC_Dep.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                ' Every label uses Pt_Gauche_Pour_Text as its x and the piece's middle height as
                ' its y. Pt_Cible.Y and the offsets are the same for each arc, so each iteration
                ' writes the same row middle. MyDecalTextInitEXT is a zero vector.
                Txt_Lim_EXT = New Point3d(Pt_Gauche_Pour_Text, Calcul_Pt_MilieuGauche(Polyline_Sup.GeometricExtents).Y, 0) + MyDecalTextInitEXT
                MyVecteurTrans = MyVecteurTrans + New Vector3d(0, ExtMaxLimExt / 2, 0) + MyDecalTextH_PL

                'Gabarit de roulage exterieur
                Pt_centre3 = Calcul_Pt_Milieu(Gab_RoulageExt.GeometricExtents)
                MyVecteurTrans2 = Pt_centre3.GetVectorTo(Pt_Cible)
                Gab_RoulageExt.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                Pt_centre3 = Calcul_Pt_Milieu(Gab_RoulageExt.GeometricExtents)
                'Translate pour remonter au sommet sup
                Pt_Centre_BORD = New Point3d(Pt_centre3.X, Pt_centre3.Y + ExtMaxGabExt / 2, 0)
                ' The piece's centre ends at Pt_Cible plus the heights of all lower rows, their
                ' gaps, and half of this row.
                MyVecteurTrans = MyVecteurTrans + Pt_Cible.GetVectorTo(Pt_Centre_BORD)
                Gab_RoulageExt.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                Txt_Gab_Ext = New Point3d(Pt_Gauche_Pour_Text, Calcul_Pt_MilieuGauche(Gab_RoulageExt.GeometricExtents).Y, 0) + MyDecalTextInitEXT
                MyVecteurTrans = MyVecteurTrans + New Vector3d(0, ExtMaxGabExt / 2, 0) + MyDecalTextH_PL

                'Raidisseur
                Pt_centre4 = Calcul_Pt_Milieu(Raid_PL.GeometricExtents)
                MyVecteurTrans2 = Pt_centre4.GetVectorTo(Pt_Cible)
                Raid_PL.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                Pt_centre4 = Calcul_Pt_Milieu(Raid_PL.GeometricExtents)
                'Translate pour remonter au sommet sup
                Pt_Centre_BORD = New Point3d(Pt_centre4.X, Pt_centre4.Y + ExtMaxRaid / 2, 0)
                MyVecteurTrans = MyVecteurTrans + Pt_Cible.GetVectorTo(Pt_Centre_BORD)
                Raid_PL.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                Txt_Raid = New Point3d(Pt_Gauche_Pour_Text, Calcul_Pt_MilieuGauche(Raid_PL.GeometricExtents).Y, 0) + MyDecalTextInitEXT
                ' Saved on the arc so that the raid's insert point follows the piece after it has
                ' moved.
                MyArc.Raid_Pt_Insert_NB = Calcul_Pt_MilieuGauche(Raid_PL.GeometricExtents) + MyDecalInsertBlocNB
                MyVecteurTrans = MyVecteurTrans + New Vector3d(0, ExtMaxRaid / 2, 0) + MyDecalTextH_PL

                'Joue superieure
                Pt_centre_SUP = Calcul_Pt_Milieu(PL_JEU_SUP.GeometricExtents)
                MyVecteurTrans2 = Pt_centre_SUP.GetVectorTo(Pt_Cible)
                PL_JEU_SUP.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                Pt_centre_SUP = Calcul_Pt_Milieu(PL_JEU_SUP.GeometricExtents)
                'Translate pour remonter au sommet sup
                Pt_Centre_BORD = New Point3d(Pt_centre_SUP.X, Pt_centre_SUP.Y + ExtMaxJoueSup / 2, 0)
                MyVecteurTrans = MyVecteurTrans + Pt_Cible.GetVectorTo(Pt_Centre_BORD)
                PL_JEU_SUP.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                Txt_Lim_SUP = New Point3d(Pt_Gauche_Pour_Text, Calcul_Pt_MilieuGauche(PL_JEU_SUP.GeometricExtents).Y, 0) + MyDecalTextInitEXT
                MyVecteurTrans = MyVecteurTrans + New Vector3d(0, ExtMaxJoueSup / 2, 0) + MyDecalTextH_PL

                'Limon interieur
                Pt_centre2 = Calcul_Pt_Milieu(L_REV.GeometricExtents)
                MyVecteurTrans2 = Pt_centre2.GetVectorTo(Pt_Cible)
                L_REV.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                ' The offset00 lines follow Pl_00 through both moves, in the same way the offset10
                ' lines follow PL_10.
                MyArc.offset00_LG_DR_Dep.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                MyArc.offset00_LG_GC_Dep.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                Pt_centre2 = Calcul_Pt_Milieu(L_REV.GeometricExtents)
                'Translate pour remonter au sommet sup
                Pt_Centre_BORD = New Point3d(Pt_centre2.X, Pt_centre2.Y + ExtMaxLimInt / 2, 0)
                ' Measured from the recentred centre rather than from Pt_Cible, so this step adds
                ' exactly (0, ExtMaxLimInt/2, 0) with no Z part.
                MyVecteurTrans = MyVecteurTrans + Pt_centre2.GetVectorTo(Pt_Centre_BORD)
                L_REV.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                MyArc.offset00_LG_DR_Dep.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                MyArc.offset00_LG_GC_Dep.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                Txt_Lim_INT = New Point3d(Pt_Gauche_Pour_Text, Calcul_Pt_MilieuGauche(L_REV.GeometricExtents).Y, 0) + MyDecalTextInitEXT
                MyVecteurTrans = MyVecteurTrans + New Vector3d(0, ExtMaxLimInt / 2, 0) + MyDecalTextH_PL

                'Gabarit de roulage interieur
                Pt_centre_INT = Calcul_Pt_Milieu(Gab_RoulageInt.GeometricExtents)
                MyVecteurTrans2 = Pt_centre_INT.GetVectorTo(Pt_Cible)
                Gab_RoulageInt.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                Pt_centre_INT = Calcul_Pt_Milieu(Gab_RoulageInt.GeometricExtents)
                'Translate pour remonter au sommet sup
                Pt_Centre_BORD = New Point3d(Pt_centre_INT.X, Pt_centre_INT.Y + ExtMaxGabInt / 2, 0)
                MyVecteurTrans = MyVecteurTrans + Pt_Cible.GetVectorTo(Pt_Centre_BORD)
                Gab_RoulageInt.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                Txt_Gab_Int = New Point3d(Pt_Gauche_Pour_Text, Calcul_Pt_MilieuGauche(Gab_RoulageInt.GeometricExtents).Y, 0) + MyDecalTextInitEXT
                MyVecteurTrans = MyVecteurTrans + New Vector3d(0, ExtMaxGabInt / 2, 0) + MyDecalTextH_PL

                'Joue inferieure
                Pt_centre_INF = Calcul_Pt_Milieu(L_JEU_INF.GeometricExtents)
                MyVecteurTrans2 = Pt_centre_INF.GetVectorTo(Pt_Cible)
                L_JEU_INF.TransformBy(Matrix3d.Displacement(MyVecteurTrans2))
                Pt_centre_INF = Calcul_Pt_Milieu(L_JEU_INF.GeometricExtents)
                'Translate pour remonter au sommet sup
                Pt_Centre_BORD = New Point3d(Pt_centre_INF.X, Pt_centre_INF.Y + ExtMaxJoueInf / 2, 0)
                ' As with Pl_00, the half height is measured from the recentred centre, so no Z
                ' difference is added.
                MyVecteurTrans = MyVecteurTrans + Pt_centre_INF.GetVectorTo(Pt_Centre_BORD)
                L_JEU_INF.TransformBy(Matrix3d.Displacement(MyVecteurTrans))
                Txt_Lim_INF = New Point3d(Pt_Gauche_Pour_Text, Calcul_Pt_MilieuGauche(L_JEU_INF.GeometricExtents).Y, 0) + MyDecalTextInitEXT
                MyVecteurTrans = MyVecteurTrans + New Vector3d(0, ExtMaxJoueInf / 2, 0) + MyDecalTextH_PL

                ' Writes the arc back at its index so that the collection holds the element
                ' carrying Raid_Pt_Insert_NB.
                ColElLFfoul(i) = MyArc
            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns the point at the left edge and mid height of the extents, with Z set to 0. For
    ''' example, extents from (10,20) to (50,80) give (10,50,0).
    ''' </summary>
    Private Function Calcul_Pt_MilieuGauche(Geometrie_Piece As Extents3d) As Point3d
        Dim MyPt As Point3d

        MyPt = New Point3d(Geometrie_Piece.MinPoint.X, Geometrie_Piece.MinPoint.Y + (Geometrie_Piece.MaxPoint.Y - Geometrie_Piece.MinPoint.Y) / 2, 0)
        Return MyPt
    End Function

    ''' <summary>
    ''' Returns the centre of the extents in X and Y, with Z set to 0. For example, extents from
    ''' (10,20) to (50,80) give (30,50,0). Because Z is dropped, a vector from a point with non-zero
    ''' Z to this centre has a Z component.
    ''' </summary>
    Private Function Calcul_Pt_Milieu(Geometrie_Piece As Extents3d) As Point3d
        Dim MyPt As Point3d
        Dim x, y As Double
        x = Geometrie_Piece.MinPoint.X + (Geometrie_Piece.MaxPoint.X - Geometrie_Piece.MinPoint.X) / 2
        y = Geometrie_Piece.MinPoint.Y + (Geometrie_Piece.MaxPoint.Y - Geometrie_Piece.MinPoint.Y) / 2
        MyPt = New Point3d(x, y, 0)
        Return MyPt
    End Function

    ''' <summary>
    ''' Scans every arc and returns, through the ByRef arguments, the largest Y extent of each piece
    ''' kind. DeplaceToles uses these as row heights. The locals start at 0, so with no arcs every
    ''' output is 0.
    ''' </summary>
    Private Sub CalculEmcombreAllObject(ByRef ExtMaxLimExt As Double, ByRef ExtMaxJoueSup As Double, ByRef ExtMaxLimInt As Double, ByRef ExtMaxJoueInf As Double, ByRef ExtMaxRaid As Double, ByRef ExtMaxGabExt As Double, ByRef ExtMaxGabInt As Double)
        Dim Geo_LimExt, Geo_JoueSup, Geo_LimInt, Geo_JoueInf, Geo_Raid, Geo_GabExt, Geo_GabInt As Extents3d
        Dim YLimExt As Double
        Dim YJoueSup As Double
        Dim YLimInt As Double
        Dim YJoueInf As Double
        Dim YRaid As Double
        Dim YGabExt As Double
        Dim YGabInt As Double
        For i = 0 To ColElLFfoul.Count() - 1
            If TypeOf (ColElLFfoul.Item(i)) Is ArcFl Then
                Dim MyARC As ArcFl = ColElLFfoul.Item(i)
                Dim L_LIMON_EXT As Polyline = MyARC.PL_10
                Dim L_JOUE_SUP As Polyline = MyARC.ToleSup
                Dim L_LIMON_INT As Polyline = MyARC.Pl_00
                Dim L_JOUE_INF As Polyline = MyARC.ToleInf
                Geo_LimExt = L_LIMON_EXT.GeometricExtents
                Geo_JoueSup = L_JOUE_SUP.GeometricExtents
                Geo_LimInt = L_LIMON_INT.GeometricExtents
                Geo_JoueInf = L_JOUE_INF.GeometricExtents

                Dim Raid_Pr As Polyline = MyARC.Raid_PL
                Dim PL_Gab_Ext As Polyline = MyARC.Gab_RoulageExt
                Dim PL_Gab_Int As Polyline = MyARC.Gab_RoulageInt
                Geo_Raid = Raid_Pr.GeometricExtents
                Geo_GabExt = PL_Gab_Ext.GeometricExtents
                Geo_GabInt = PL_Gab_Int.GeometricExtents


                ' The label x comes only from the element at index 1, and only if that element is
                ' an arc. It is the smallest MinPoint.X among PL_10, ToleSup, Pl_00 and ToleInf;
                ' the raid and gabarit pieces are not included. Starting at 1E17 makes the first
                ' comparison always take the piece's value. If index 1 is not an arc,
                ' Pt_Gauche_Pour_Text keeps its earlier value.
                If i = 1 Then
                    Pt_Gauche_Pour_Text = 100000000000000000
                    If Pt_Gauche_Pour_Text > L_LIMON_EXT.GeometricExtents.MinPoint.X Then Pt_Gauche_Pour_Text = L_LIMON_EXT.GeometricExtents.MinPoint.X
                    If Pt_Gauche_Pour_Text > L_JOUE_SUP.GeometricExtents.MinPoint.X Then Pt_Gauche_Pour_Text = L_JOUE_SUP.GeometricExtents.MinPoint.X
                    If Pt_Gauche_Pour_Text > L_LIMON_INT.GeometricExtents.MinPoint.X Then Pt_Gauche_Pour_Text = L_LIMON_INT.GeometricExtents.MinPoint.X
                    If Pt_Gauche_Pour_Text > L_JOUE_INF.GeometricExtents.MinPoint.X Then Pt_Gauche_Pour_Text = L_JOUE_INF.GeometricExtents.MinPoint.X

                End If
                ' Keeps a running maximum. For example, raid heights of 120, 180 and 150 leave
                ' YRaid at 180.
                If YRaid < Geo_Raid.MaxPoint.Y - Geo_Raid.MinPoint.Y Then YRaid = Geo_Raid.MaxPoint.Y - Geo_Raid.MinPoint.Y
                If YGabExt < Geo_GabExt.MaxPoint.Y - Geo_GabExt.MinPoint.Y Then YGabExt = Geo_GabExt.MaxPoint.Y - Geo_GabExt.MinPoint.Y
                If YGabInt < Geo_GabInt.MaxPoint.Y - Geo_GabInt.MinPoint.Y Then YGabInt = Geo_GabInt.MaxPoint.Y - Geo_GabInt.MinPoint.Y

                If YLimExt < Geo_LimExt.MaxPoint.Y - Geo_LimExt.MinPoint.Y Then YLimExt = Geo_LimExt.MaxPoint.Y - Geo_LimExt.MinPoint.Y
                If YJoueSup < Geo_JoueSup.MaxPoint.Y - Geo_JoueSup.MinPoint.Y Then YJoueSup = Geo_JoueSup.MaxPoint.Y - Geo_JoueSup.MinPoint.Y
                If YLimInt < Geo_LimInt.MaxPoint.Y - Geo_LimInt.MinPoint.Y Then YLimInt = Geo_LimInt.MaxPoint.Y - Geo_LimInt.MinPoint.Y
                If YJoueInf < Geo_JoueInf.MaxPoint.Y - Geo_JoueInf.MinPoint.Y Then YJoueInf = Geo_JoueInf.MaxPoint.Y - Geo_JoueInf.MinPoint.Y
            End If
        Next
        ExtMaxLimExt = YLimExt
        ExtMaxJoueSup = YJoueSup
        ExtMaxLimInt = YLimInt
        ExtMaxJoueInf = YJoueInf
        ExtMaxRaid = YRaid
        ExtMaxGabExt = YGabExt
        ExtMaxGabInt = YGabInt
    End Sub


    ''' <summary>
    ''' Draws a line from the fixed point (10000,10000,0) to Pt_Test in the given record. It also
    ''' registers the line with the transaction, so it is kept when that transaction commits.
    ''' </summary>
    Public Shared Sub Debug_TestPoint(ByRef Trans As Transaction, ByRef BlcTabRec As BlockTableRecord, Pt_Test As Point3d)
        Dim MyLine As Line
        Dim MyPtTest As New Point3d(10000, 10000, 0)
        MyLine = New Line(MyPtTest, Pt_Test)
        BlcTabRec.AppendEntity(MyLine)
        Trans.AddNewlyCreatedDBObject(MyLine, True)
    End Sub

    ''' <summary>
    ''' Sets Rayon_VD to the arc radius divided by the square of the cosine of the angle of
    ''' Lg_SousMarchesJEU, in radians. For example, radius 500 at 30° gives cos² = 0.75 and 666.67,
    ''' while an angle of 0 leaves the radius unchanged.
    ''' </summary>
    Private Sub Calcul_Rayon_ToleVD(ByRef Monarc As ArcFl)
        Dim Lg_SousMarchesJeu As Line = Trans.GetObject(Lg_SousMarchesJEU_ID, OpenMode.ForRead)
        Dim cos As Double = System.Math.Cos(Lg_SousMarchesJeu.Angle)
        Dim cos_Carre As Double = cos * cos
        Monarc.Rayon_VD = Monarc.Ent.Radius / cos_Carre
    End Sub

    ''' <summary>
    ''' For each element, draws a vertical line from Pt_Base.Y to Pt_Fin.Y at the cumulative step
    ''' position and stores its ObjectId in Lg_Fin, which DeplaceToles later reads. Arcs also
    ''' receive four offset curves and their lengths. If the last element is straight, its end line
    ''' also gets an offset curve.
    ''' </summary>
    Private Sub DessinLgChangeDirection()
        Dim NumMarche As Integer = 0
        Dim ColSecCarCol As New DBObjectCollection
        For i As Integer = 0 To ColElLFfoul.Count - 1
            If TypeOf (ColElLFfoul.Item(i)) Is ArcFl Then
                Dim MyArc As ArcFl = ColElLFfoul.Item(i)
                ' NumMarche adds up across elements, so each end line's x counts all the steps so
                ' far.
                NumMarche += MyArc.NumMarche
                Dim Arc As Arc = MyArc.Ent
                ' Offsets of ±Prof_Lg/2 give OffSet11 and Offset01, and offsets of ±(Prof_Lg/2 -
                ' Ep_Tole) give offset10 and OffSet00. For example, Prof_Lg 300 and Ep_Tole 5 give
                ' 150, -150, 145 and -145. Item(0) takes the first curve returned.
                ColSecCarCol = Arc.GetOffsetCurves(Prof_Lg / 2)
                MyArc.OffSet11 = ColSecCarCol.Item(0)
                ColSecCarCol = Arc.GetOffsetCurves(-Prof_Lg / 2)
                MyArc.Offset01 = ColSecCarCol.Item(0)
                ColSecCarCol = Arc.GetOffsetCurves(Prof_Lg / 2 - Ep_Tole)
                MyArc.offset10 = ColSecCarCol.Item(0)
                ColSecCarCol = Arc.GetOffsetCurves(-Prof_Lg / 2 + Ep_Tole)
                MyArc.OffSet00 = ColSecCarCol.Item(0)

                MyArc.offset11_Lg = MyArc.OffSet11.Length
                MyArc.offset01_Lg = MyArc.Offset01.Length
                MyArc.offset10_Lg = MyArc.offset10.Length
                MyArc.offset00_Lg = MyArc.OffSet00.Length
                Dim Point_Bas, Point_Haut As Point3d
                ' The x value works out to (NumMarche - 1) * Giron + X. For example, NumMarche 3,
                ' Giron 250 and X 100 give 750 - 150 = 600. The line runs from the base up to
                ' Pt_Fin.Y, so its EndPoint is the top point that DeplaceToles reads.
                Point_Bas = New Point3d(NumMarche * Giron - (Giron - MyArc.X), Pt_Base.Y, Pt_Base.Z)
                Point_Haut = New Point3d(NumMarche * Giron - (Giron - MyArc.X), Pt_Fin.Y, Pt_Base.Z)
                Dim MyLine As New Line(Point_Bas, Point_Haut)
                BlcTabRec.AppendEntity(MyLine)
                Trans.AddNewlyCreatedDBObject(MyLine, True)
                MyArc.Lg_Fin = MyLine.ObjectId
                ColElLFfoul(i) = MyArc
            ElseIf TypeOf (ColElLFfoul.Item(i)) Is LgFl Then
                Dim MyLg As LgFl = ColElLFfoul.Item(i)
                NumMarche += MyLg.NumMarche
                Dim Point_Bas, Point_Haut As Point3d
                Dim MyLine As Line
                ' When X is at least Giron, within the global point tolerance, the line is placed
                ' at the full multiple NumMarche*Giron. For example, with Giron 250 and NumMarche
                ' 2, X = 260 gives x = 500, while X = 100 gives 350.
                If MyLg.X > Giron Or System.Math.Abs(MyLg.X - Giron) < Tolerance.Global.EqualPoint Then
                    Point_Bas = New Point3d(NumMarche * Giron, Pt_Base.Y, Pt_Base.Z)
                    Point_Haut = New Point3d(NumMarche * Giron, Pt_Fin.Y, Pt_Base.Z)
                    MyLine = New Line(Point_Bas, Point_Haut)
                Else
                    Point_Bas = New Point3d(NumMarche * Giron - (Giron - MyLg.X), Pt_Base.Y, Pt_Base.Z)
                    Point_Haut = New Point3d(NumMarche * Giron - (Giron - MyLg.X), Pt_Fin.Y, Pt_Base.Z)
                    MyLine = New Line(Point_Bas, Point_Haut)
                End If
                BlcTabRec.AppendEntity(MyLine)
                Trans.AddNewlyCreatedDBObject(MyLine, True)
                MyLg.Lg_Fin = MyLine.ObjectId


                ' Runs only for the last element of the collection, and only in the
                ' straight-element branch.
                If i = ColElLFfoul.Count - 1 Then
                    Dim S_LIM_GARD_HTE As Double = ColParams.Item("S_LIM_GARD_HTE")
                    Dim S_FIX_PLT_HT_FLG_2 As Boolean = ColParams.Item("S_FIX_PLT_HT_FLG-2")
                    If S_FIX_PLT_HT_FLG_2 = True Then
                        Dim S_FIX_PLT_EP As Double = ColParams.Item("S_FIX_PLT_EP-2")
                        ' The offset is the height minus the plate thickness, e.g. 1000 and 40
                        ' give -960. The thickness key depends on the top plate's flag
                        ' S_FIX_PLT_HT_FLG-2, and a missing key throws.
                        Dim ColSecCar1 As DBObjectCollection = MyLine.GetOffsetCurves(-(S_LIM_GARD_HTE - S_FIX_PLT_EP))
                        MyLg.OffSet_Der_Lg_Jeu_Haut = ColSecCar1.Item(0)
                    Else
                        ' Without the top-plate flag, the standard thickness is used. For example,
                        ' 1000 and 20 give an offset of -980.
                        Dim S_STD_EP As Double = ColParams.Item("S_STD_EP")
                        Dim ColSecCar1 As DBObjectCollection = MyLine.GetOffsetCurves(-(S_LIM_GARD_HTE - S_STD_EP))
                        MyLg.OffSet_Der_Lg_Jeu_Haut = ColSecCar1.Item(0)
                    End If
                End If

                ' Writes the element back at its index so that the collection holds the updated
                ' Lg_Fin and offset curve.
                ColElLFfoul(i) = MyLg
            End If
        Next

    End Sub

End Class
