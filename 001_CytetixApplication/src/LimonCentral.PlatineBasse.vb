' Draws the lower fixing plate of the central stringer as a top view and an elevation when the
' parameters ask for one; otherwise it computes the standard lower points used when there is no
' plate. The plate position comes from intersecting the floor clearance line, offset by the plate
' thickness, with the under-tread line and with an offset copy of it. These lines are read through
' the current transaction Trans. The same intersection points replace the bottom corners of the
' first element of ColElLFfoul, so the stringer outline and the plate share those corners. Results
' are stored in class fields rather than returned.
Imports Ces.CAO.Utility
Imports Cytetix.Ouverture
Imports Cytetix.Creation_Elements
Imports Cytetix.LimonDroit
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Runtime
Partial Public Class LimonCentral


    ''' <summary>
    ''' Sizes come from ColParams as strings and are converted with CDbl, so a missing or
    ''' non-numeric entry throws before anything is drawn.
    ''' </summary>
    Private Sub Dessine_Platine_Basse()

        ' The flag picks between building both plate polylines and only computing Std_Pt_BasMil_El
        ' and Std_Pt_Bas_VD.
        If CBool(ColParams("S_FIX_PLT_HT_FLG")) Then

            Dim Hauteur As Double
            Dim Largeur As Double
            Dim Entraxe As Double
            Dim Ray As Double
            Dim Ep As Double

            Hauteur = CDbl(ColParams("S_FIX_PLT_HT"))
            Largeur = CDbl(ColParams("S_FIX_PLT_LG"))
            Entraxe = CDbl(ColParams("S_FIX_PLT_ENTRPERC"))
            Ray = CDbl(ColParams("S_FIX_PLT_RAY"))
            Ep = CDbl(ColParams("S_FIX_PLT_EP"))

            'PT A GAUCHE
            Dim Lg_JEU As Line = Trans.GetObject(Lg_Sol_JEU_ID, OpenMode.ForRead)
            ' GetOffsetCurves returns a collection, and only its first curve is kept, offset by
            ' the plate thickness Ep.
            Lg_JEU = Lg_JEU.GetOffsetCurves(Ep)(0)

            'PT A DROITE
            Dim Lg_SousVoussure As Line = Trans.GetObject(Lg_SousMarchesJEU_ID, OpenMode.ForRead)
            ' The under-tread line is offset by -Prof_Ht, and the count check below guards against
            ' an empty or split result.
            Dim Col_Offset As DBObjectCollection = Lg_SousVoussure.GetOffsetCurves(-Prof_Ht)

            Dim Col_interect_pt As New Point3dCollection
            Dim pt_G As Point3d
            Dim pt_D As Point3d

            Dim param1 As New IntPtr
            Dim param2 As New IntPtr

            If Col_Offset.Count = 1 Then


                Dim Lg_souV_Offset As Line = Col_Offset(0)


                ' ExtendBoth lets the lines meet even when their segments do not overlap. If
                ' either count check fails, pt_G and pt_D keep their default value (0,0,0) for the
                ' rest of the method.
                Lg_JEU.IntersectWith(Lg_souV_Offset, Intersect.ExtendBoth, Col_interect_pt, param1, param2)
                If Col_interect_pt.Count = 1 Then
                    pt_G = Col_interect_pt(0)

                    ' A new collection is needed because IntersectWith adds to the collection it
                    ' is given, which already holds pt_G.
                    Col_interect_pt = New Point3dCollection
                    Lg_JEU.IntersectWith(Lg_SousVoussure, Intersect.ExtendBoth, Col_interect_pt, param1, param2)
                    pt_D = Col_interect_pt(0)

                End If

            End If



            Dim Elt_Limon As New LgFl

            ' The first stringer element gets pt_D as its upper corner and pt_G as its lower
            ' corner, then is stored back at index 0.
            Elt_Limon = ColElLFfoul.Item(0)

            Elt_Limon.Pt_HG = pt_D
            Elt_Limon.Pt_BG = pt_G

            ColElLFfoul.Item(0) = Elt_Limon


            Dim cote As Double
            Dim X_Milieu As Double

            ' The two branches give the same midpoint in either order, e.g. pt_G.X = 100 and
            ' pt_D.X = 40 give cote = 60 and X_Milieu = 70.
            If pt_G.X > pt_D.X Then
                cote = pt_G.X - pt_D.X
                X_Milieu = pt_D.X + (cote / 2)
            Else
                cote = pt_D.X - pt_G.X
                X_Milieu = pt_G.X + (cote / 2)
            End If


            'PT Au Milieu 
            Dim pt_Milieu As New Point3d(X_Milieu, pt_G.Y, pt_G.Z)

            'Platine vue de dessus
            Dim Pl_VD As New Polyline

            'Création polyligne dans le MCS
            Dim Pt_Insertion2d As Point2d

            'PT D'INSERTION DANS LE MEP
            Pl_VD.AddVertexAt(Pl_VD.NumberOfVertices, Me.Pt_base2d, 0.0, 0.0, 0.0)

            ' The rectangle is built from the base point, Hauteur + 2*Entraxe high and Largeur +
            ' 2*Entraxe wide. For example, Hauteur 200, Largeur 100 and Entraxe 50 give 200 wide
            ' by 300 high.
            Pt_Insertion2d = New Point2d(Pt_base2d.X, Pt_Base.Y + Hauteur + 2 * Entraxe)
            Pl_VD.AddVertexAt(Pl_VD.NumberOfVertices, Pt_Insertion2d, 0.0, 0.0, 0.0)

            Pt_Insertion2d = New Point2d(Pt_Insertion2d.X + Largeur + (2 * Entraxe), Pt_Insertion2d.Y)
            Pl_VD.AddVertexAt(Pl_VD.NumberOfVertices, Pt_Insertion2d, 0.0, 0.0, 0.0)

            Pt_Insertion2d = New Point2d(Pt_Insertion2d.X, Pt_Insertion2d.Y - (Hauteur + (2 * Entraxe)))
            Pl_VD.AddVertexAt(Pl_VD.NumberOfVertices, Pt_Insertion2d, 0.0, 0.0, 0.0)

            Pl_VD.Closed = True

            'Centre du Rectangle
            Dim New_Ext3d As Extents3d = Pl_VD.GeometricExtents

            ' The centre comes from the extents so that rotation and displacement can both refer
            ' to it.
            Dim Pt_Centre_base As New Point3d(New_Ext3d.MinPoint.X + (New_Ext3d.MaxPoint.X - New_Ext3d.MinPoint.X) / 2,
                                               New_Ext3d.MinPoint.Y + (New_Ext3d.MaxPoint.Y - New_Ext3d.MinPoint.Y) / 2, 0.0)
            'VECTEUR HAUTEUR
            Dim V_Ht As New Vector3d(0, 300 + Prof_Ht, 0)

            'VECTEUR DE DEPLACEMENT
            Dim V_Dep_Pl_Basse As Vector3d = Pt_Centre_base.GetVectorTo(pt_Milieu) - V_Ht

            'FIX DES COORDONNEES
            Dim WCS_from_MCS As Matrix3d = Doc.Editor.CurrentUserCoordinateSystem
            Dim My_CoordSys As CoordinateSystem3d = WCS_from_MCS.CoordinateSystem3d
            'Rotation de l'objet
            Pl_VD.TransformBy(Matrix3d.Rotation(ConversionDegreRadian(90), My_CoordSys.Zaxis, Pt_Centre_base))
            'Deplacement de l'objet
            Pl_VD.TransformBy(Matrix3d.Displacement(V_Dep_Pl_Basse))

            Platine_Basse_VD = Pl_VD


            'Platine en elevation
            Dim Pl_EL As New Polyline

            'PT D'INSERTION DANS LE MEP
            Dim Pt_Insertion_EL As New Point2d(
                pt_Milieu.X - ((Hauteur + (2 * Entraxe)) / 2), pt_Milieu.Y)
            ' The elevation is Hauteur + 2*Entraxe wide, centred on X_Milieu, with its top edge at
            ' pt_Milieu.Y and a depth of Ep downward. With a width of 300 and X_Milieu = 70, it
            ' runs from X = -80 to X = 220.
            Pl_EL.AddVertexAt(Pl_EL.NumberOfVertices, Pt_Insertion_EL, 0.0, 0.0, 0.0)

            Pt_Insertion_EL = New Point2d(Pt_Insertion_EL.X + (Hauteur + (2 * Entraxe)), Pt_Insertion_EL.Y)
            Pl_EL.AddVertexAt(Pl_EL.NumberOfVertices, Pt_Insertion_EL, 0.0, 0.0, 0.0)

            Pt_Insertion_EL = New Point2d(Pt_Insertion_EL.X, Pt_Insertion_EL.Y - Ep)
            Pl_EL.AddVertexAt(Pl_EL.NumberOfVertices, Pt_Insertion_EL, 0.0, 0.0, 0.0)

            Pt_Insertion_EL = New Point2d(Pt_Insertion_EL.X - (Hauteur + (2 * Entraxe)), Pt_Insertion_EL.Y)
            Pl_EL.AddVertexAt(Pl_EL.NumberOfVertices, Pt_Insertion_EL, 0.0, 0.0, 0.0)

            Pl_EL.Closed = True


            Platine_Basse_EL = Pl_EL

        Else
            'Sans platine : points standard, au milieu du bas du limon et sous la vue de dessus
            Dim Elt_Limon As LgFl = ColElLFfoul.Item(0)
            ' This is the midpoint between the stringer's upper and lower corners, read from the
            ' first element as it currently stands.
            Std_Pt_BasMil_El = Elt_Limon.Pt_HG + (Elt_Limon.Pt_BG - Elt_Limon.Pt_HG) / 2
            Std_Pt_Bas_VD = Std_Pt_BasMil_El - New Vector3d(0, 300 + Prof_Ht, 0)
        End If

    End Sub

    ''' <summary>
    ''' With no As clause, the result is returned as Object; 90 gives π/2.
    ''' </summary>
    Function ConversionDegreRadian(ByVal angle As Double)
        Dim Angle_radian = angle * Math.PI / 180
        Return Angle_radian
    End Function
    Function ConvertionRadianDegre(ByVal angle_Rad As Double)

        Dim Angle_degre As Double = (180 * angle_Rad) / Math.PI
        Return Angle_degre

    End Function
    ''' <summary>
    ''' Créer un encombrement à partir de 4 points
    ''' </summary>
    Private Function Encombre(ByVal Pt1 As Point3d, ByVal Pt2 As Point3d, ByVal Pt3 As Point3d,
                              ByVal Pt4 As Point3d,
                              ByVal BaseY As Point3d,
                              ByVal BaseX As Point3d,
                              ByRef VecX As Vector3d,
                              ByRef VecY As Vector3d,
                              Optional ByVal JeuX As Double = 0,
                              Optional ByVal JeuY As Double = 0) As Point3dCollection

        ' Builds the XY bounding rectangle of four points with Z set to 0, listed as (Xmin,Ymin),
        ' (Xmin,Ymax), (Xmax,Ymax), (Xmax,Ymin). For example, (0,0), (10,5), (4,-2) and (8,9) give
        ' (0,-2), (0,9), (10,9) and (10,-2).
        Dim collection_retour As New Point3dCollection
        Dim PtB1 As Point3d
        Dim PtB2 As Point3d
        Dim PtB3 As Point3d
        Dim PtB4 As Point3d

        'calcul des Xmini et Ymini
        Dim Xmini, Xmaxi, Ymini, Ymaxi As Double

        Xmini = Math.Min(Pt1.X, Pt2.X)
        Xmini = Math.Min(Xmini, Pt3.X)
        Xmini = Math.Min(Xmini, Pt4.X)

        Ymini = Math.Min(Pt1.Y, Pt2.Y)
        Ymini = Math.Min(Ymini, Pt3.Y)
        Ymini = Math.Min(Ymini, Pt4.Y)

        'calcul des Xmaxi et Ymaxi
        Xmaxi = Math.Max(Pt1.X, Pt2.X)
        Xmaxi = Math.Max(Xmaxi, Pt3.X)
        Xmaxi = Math.Max(Xmaxi, Pt4.X)

        Ymaxi = Math.Max(Pt1.Y, Pt2.Y)
        Ymaxi = Math.Max(Ymaxi, Pt3.Y)
        Ymaxi = Math.Max(Ymaxi, Pt4.Y)

        PtB1 = New Point3d(Xmini, Ymini, 0.0)
        PtB2 = New Point3d(Xmini, Ymaxi, 0.0)
        PtB3 = New Point3d(Xmaxi, Ymaxi, 0.0)
        PtB4 = New Point3d(Xmaxi, Ymini, 0.0)

        collection_retour.Add(PtB1)
        collection_retour.Add(PtB2)
        collection_retour.Add(PtB3)
        collection_retour.Add(PtB4)

        ' VecX runs from Pt_Base to the top-left corner PtB2 and is shifted by JeuX along X. VecY,
        ' below, runs from Pt_Base to the bottom-right corner PtB4 and is shifted by JeuY along Y.
        ' A zero clearance gives the bare vector.
        If JeuX <> 0 Then
            VecX = Pt_Base.GetVectorTo(PtB2) + New Vector3d(JeuX, 0.0, 0.0)
        Else
            VecX = Pt_Base.GetVectorTo(PtB2)
        End If


        If JeuY <> 0 Then
            VecY = Pt_Base.GetVectorTo(PtB4) + New Vector3d(0.0, JeuY, 0.0)
        Else
            VecY = Pt_Base.GetVectorTo(PtB4)
        End If

        Return collection_retour

    End Function
End Class
