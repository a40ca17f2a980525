Imports System
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Cytetix.Ces_Geometrie

Partial Public Class LimonCentral

  '========================================================================================================================================================

  '========================================================================================================================================================
  'pour l'importation de données depuis la palette limon
  '========================================================================================================================================================

  'pour récupérer les valeurs du sol (matériau, épaisseur, ID)
  'pour gérer les paramètres du limon (épaisseur, longueur de poutre, longueur de l'amorce)
  'on gère les largeurs de marches
  '========================================================================================================================================================
  'Sert pour dessiner l'épaisseur des tôles.

  Private Sub CalculToles()

    ' Walks the segments in key order. Each ArcFl gets its starter outlines, upper and lower
    ' plates and a hatched front-view boundary, all added to the drawing. Each LgFl is only
    ' repositioned from its predecessor. Trans must be open and BlcTabRec open for write.
    Dim i As Integer

    Dim Ratio As Double
    Dim Ratio01 As Double

    Dim LinkFirstLast As Curve

    Dim coll As DBObjectCollection
    Dim collIds As ObjectIdCollection

    Dim d As Double
    Dim BoutUn, BoutDeux As Arc
    Dim HatchFF As Hatch
    Dim LFF As ArcFl
    Dim Ratio10 As Double

    Dim ToleVD, ToleInf, Contour_Hatch As Polyline
    'résultat de ColElLFfoul.Item()
    Dim arcF1, arcF2 As Object
    Dim Pt_AttStart, Pt_AttEnd As Point3d 'on a nos deux attracteurs
    'Les vecteurs que je vais utiliser
    Dim VectHG_HD, VectBD_BG, VectHD_HG As Vector3d, VectBG_BD As Vector3d, VectTole As Vector3d
    Dim Arc_RayonVD As Arc
    Dim LgDroit As LgFl

    ' Keys are read from 0 to Count - 1 in ascending order, so they must be contiguous from 0.
    ' Each segment looks up its predecessor at NumOrdre - 1, which this order has already
    ' recomputed, so NumOrdre is expected to equal the key.
    For i = 0 To ColElLFfoul.Count - 1

      If TypeOf ColElLFfoul.Item(i) Is ArcFl Then
        'On démarre par obtenir l'objet arcFl
        LFF = ColElLFfoul.Item(i)
        'On doit calculer l'attracteur de l'arcFl
        'C'est en fonction de la nature (arc ou ligne) de l'arc-fils
        'que se fait le calcul de son point d'insertion et de sa géométrie
        '----------------------------------------------------------------------------------------------------------------------------
        'Reprise après recollement
        '-------------------------
        'C'est du hard-coding!
        '---------------------
        'Purement et simplement!
        'Le calcul d'insert des arc-fils ne prend en compte 
        'que la nature du premier segment!!!
        '------------------------------------
        arcF1 = (ColElLFfoul.Item(LFF.NumOrdre - 1))
        ' arcF1 is late bound, so the previous element must expose Lg_Fin or the call fails at
        ' run time. An ArcFl with NumOrdre 0 would look up key -1, which does not exist.
        ColElLFfoul.Item(i) = Calcul_Insertion_Courbe(LFF, arcF1.Lg_Fin)

        'on réactualise avec la nouvelle géométrie.
        '----------------------------------------------------------------------------------------------------------------------------
        Ratio = ColParams.Item("S_LIM_AMORCE")

        Dim Lg_Cr As New Polyline()
        'on calcule le vecteur
        VectBG_BD = LFF.Pt_HG.GetVectorTo(LFF.offset10_Pt_HD)
        ' Scales the vector to its length plus the starter length Ratio. With a length of 200
        ' and Ratio 50 the factor is 1.25, so the HD corners land 50 beyond offset10_Pt_HD. A
        ' zero length gives a non-finite factor.
        Ratio01 = (VectBG_BD.Length + Ratio) / VectBG_BD.Length
        VectBD_BG = VectBG_BD * Ratio01
        '----
        VectHD_HG = LFF.offset10_Pt_HD.GetVectorTo(LFF.Pt_HG)
        Ratio10 = (VectHD_HG.Length + Ratio) / VectHD_HG.Length
        VectHG_HD = VectHD_HG * Ratio10
        'et on construit les points de ma polyligne
        LFF.Pt_Amorce_10_HD = LFF.Pt_HG + VectBD_BG
        LFF.Pt_Amorce_10_BD = LFF.Pt_BG + VectBD_BG
        ' Applied from the other end, this puts the HG corners Ratio before Pt_HG. The piece
        ' therefore covers the span plus Ratio at each end: 200 + 2 × 50 = 300.
        LFF.Pt_Amorce_10_HG = LFF.offset10_Pt_HD + VectHG_HD
        LFF.Pt_Amorce_10_BG = LFF.offset10_Pt_BD + VectHG_HD

        'On applique le décalage "Ep_Tole" (la tolerance de pose de tôle)
        VectTole = New Vector3d(0.0, Ep_Tole, 0.0) 'C'est le vecteur de décalage des tôles
        ' The inset is along Y only, whatever the segment direction: H corners move down and B
        ' corners move up. With the H points above the B points, a height of 40 and Ep_Tole 5
        ' leave 30.
        LFF.Pt_Amorce_10_HD -= VectTole
        LFF.Pt_Amorce_10_HG -= VectTole
        LFF.Pt_Amorce_10_BD += VectTole
        LFF.Pt_Amorce_10_BG += VectTole

        With Lg_Cr
          ' The fifth vertex repeats the first and Closed stays False, so the outline closes
          ' through the repeated vertex.
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_10_BG.X, LFF.Pt_Amorce_10_BG.Y), 0, 0, 0)
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_10_BD.X, LFF.Pt_Amorce_10_BD.Y), 0, 0, 0)
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_10_HD.X, LFF.Pt_Amorce_10_HD.Y), 0, 0, 0)
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_10_HG.X, LFF.Pt_Amorce_10_HG.Y), 0, 0, 0)
          'la dernière seulement si la polylique est fermée.
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_10_BG.X, LFF.Pt_Amorce_10_BG.Y), 0, 0, 0)
        End With

        ' The end lines use the plain span ends, without the starter extension, but keep the
        ' same Ep_Tole inset.
        LFF.offset10_LG_DR_Dep = New Line((LFF.offset10_Pt_HD - VectTole), (LFF.offset10_Pt_BD + VectTole))
        LFF.offset10_LG_GC_Dep = New Line((LFF.Pt_HG - VectTole), (LFF.Pt_BG + VectTole))
        LFF.PL_10 = Lg_Cr 'Assignation de l'attribut.


        '----------------------------------------------------------------------------------------------------------------------------
        'Construction de l'arc de rayon VD qui constitue la ligne supérieur de la vue de face.
        '--------------------------------------------------------------------------------------

        'on construit e premier point de notre arc
        Pt_AttStart = New Point3d(LFF.Pt_HD.X - (LFF.Pt_HD.X - LFF.Pt_HG.X) / 3, LFF.Pt_HD.Y, LFF.Pt_HD.Z)

        'On Assigne le rayon de la tôle VD
        Calcul_Rayon_ToleVD(LFF)

        'Construction de l'arc de base
        'qui servira à la construction de l'arc de rayon DV
        Arc_RayonVD = New Arc(Pt_AttStart, LFF.Rayon_VD, LFF.Offset01.StartAngle, LFF.Offset01.EndAngle)

        '=========================================================
        'Calcul relatif à la construction de la vue de face
        '--------------------------------------------------

        'Voilà la fonction qui retoune le point correspondant à cette distance.
        d = LFF.Pt_HG.DistanceTo(LFF.Pt_HD)

        'Nous avons donc la distance entre les deux points de notre arc
        'on déduit le second point de notre arc : Pt_AttEnd
        Pt_AttEnd = Arc_RayonVD.GetPointAtDist(d)

        'Construction des âmes

        Arc_RayonVD = Ces_Arc.MakeArc(Pt_AttStart, Arc_RayonVD.StartPoint, Pt_AttEnd, LFF.Rayon_VD)

        ' Offsets of ±(Prof_Lg / 2 - Ep_Tole) give two plate faces Prof_Lg - 2 × Ep_Tole apart.
        ' Prof_Lg 100 and Ep_Tole 5 give ±45, so the faces are 90 apart. Reading coll(0) needs
        ' the offset to return at least one curve.
        coll = Arc_RayonVD.GetOffsetCurves((Prof_Lg / 2) - Ep_Tole)
        BoutUn = coll(0)
        coll = Arc_RayonVD.GetOffsetCurves(-((Prof_Lg / 2) - Ep_Tole))
        BoutDeux = coll(0)

        'Construction de la cellule de l'arc de rayon VD
        '----------------------------------------------- 
        ToleVD = New Polyline()
        'On rajoute les vertices
        'le premier point
        ToleVD.AddVertexAt(ToleVD.NumberOfVertices, New Point2d(BoutDeux.StartPoint.X, BoutDeux.StartPoint.Y), 0, 0, 0)
        'le second point
        ToleVD.AddVertexAt(ToleVD.NumberOfVertices, New Point2d(BoutUn.StartPoint.X, BoutUn.StartPoint.Y), 0, 0, 0)

        ' The two start points and this end link let BoutUn, the link and BoutDeux each share an
        ' end with the chain. JoinEntities needs that to produce one continuous outline.
        LinkFirstLast = New Line(BoutUn.EndPoint, BoutDeux.EndPoint)

        Dim BoutDr(2) As Curve
        BoutDr(0) = BoutUn
        BoutDr(1) = BoutDeux
        BoutDr(2) = LinkFirstLast

        ToleVD.JoinEntities(BoutDr)
        LFF.ToleSup = ToleVD

        'Construction de l'arc de base
        'qui servira à la construction de l'arc de rayon DV
        '----------------------------------------------------------------------
        'Construction de la cellule de l'arc de rayon VD qui constitue la ligne inférieure de la vue de face
        '--------------------------------------------------------------------------------------------------
        Dim Pl_Cr00 As New Polyline
        ' This is the same starter construction, now on offset00_Pt_HD. It reuses Ratio and the
        ' VectTole set earlier in this iteration.
        VectBG_BD = LFF.Pt_HG.GetVectorTo(LFF.offset00_Pt_HD)
        Ratio01 = (VectBG_BD.Length + Ratio) / VectBG_BD.Length
        VectBD_BG = VectBG_BD * Ratio01
        VectHD_HG = LFF.offset00_Pt_HD.GetVectorTo(LFF.Pt_HG)
        Ratio10 = (VectHD_HG.Length + Ratio) / VectHD_HG.Length
        VectHG_HD = VectHD_HG * Ratio10
        LFF.Pt_Amorce_00_HD = LFF.Pt_HG + VectBD_BG
        LFF.Pt_Amorce_00_BD = LFF.Pt_BG + VectBD_BG
        LFF.Pt_Amorce_00_HG = LFF.offset00_Pt_HD + VectHG_HD
        LFF.Pt_Amorce_00_BG = LFF.offset00_Pt_BD + VectHG_HD

        LFF.Pt_Amorce_00_HD -= VectTole
        LFF.Pt_Amorce_00_HG -= VectTole
        LFF.Pt_Amorce_00_BD += VectTole
        LFF.Pt_Amorce_00_BG += VectTole

        With Pl_Cr00
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_00_BG.X, LFF.Pt_Amorce_00_BG.Y), 0, 0, 0)
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_00_BD.X, LFF.Pt_Amorce_00_BD.Y), 0, 0, 0)
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_00_HD.X, LFF.Pt_Amorce_00_HD.Y), 0, 0, 0)
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_00_HG.X, LFF.Pt_Amorce_00_HG.Y), 0, 0, 0)
          'la dernière seulement si la polylique est fermée.
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_Amorce_00_BG.X, LFF.Pt_Amorce_00_BG.Y), 0, 0, 0)
        End With
        LFF.Pl_00 = Pl_Cr00
        LFF.offset00_LG_DR_Dep = New Line((LFF.offset00_Pt_HD - VectTole), (LFF.offset00_Pt_BD + VectTole))
        LFF.offset00_LG_GC_Dep = New Line((LFF.Pt_HG - VectTole), (LFF.Pt_BG + VectTole))

        '==============================================
        'Construction de l'arc de rayon VD   Mainteant les aciers inf
        'On Assigne le rayon de la tôle VD
        Calcul_Rayon_ToleVD(LFF)
        'Construction de l'arc de base
        'qui servira à la construction de l'arc de rayon DV
        Arc_RayonVD = New Arc(Pt_AttStart, LFF.Rayon_VD, LFF.OffSet11.StartAngle, LFF.OffSet11.EndAngle)
        '=========================================================
        'Calcul relatif à la construction de la vue de face
        '--------------------------------------------------

        'Voilà la fonction qui retoune le point correspondant à cette distance.
        d = LFF.Pt_HG.DistanceTo(LFF.Pt_HD)

        'Nous avons donc la distance entre les deux points de notre arc
        'on déduit le second point de notre arc : Pt_AttEnd
        Pt_AttEnd = Arc_RayonVD.GetPointAtDist(d)
        ' The lower plate arc keeps the centre Pt_AttStart, the radius and the distance d of the
        ' upper one. Only the angles come from OffSet11.
        Arc_RayonVD = Ces_Arc.MakeArc(Pt_AttStart, Arc_RayonVD.StartPoint, Pt_AttEnd, LFF.Rayon_VD)


        '==============================================
        'Construction des âmes
        coll = Arc_RayonVD.GetOffsetCurves((Prof_Lg / 2) - Ep_Tole)
        BoutUn = coll(0)
        coll = Arc_RayonVD.GetOffsetCurves(-((Prof_Lg / 2) - Ep_Tole))
        BoutDeux = coll(0)

        'Construction de la cellule de l'arc de rayon VD
        '----------------------------------------------- 
        ToleInf = New Polyline()
        'On rajoute les vertices
        'le premier point
        ToleInf.AddVertexAt(ToleInf.NumberOfVertices, New Point2d(BoutDeux.StartPoint.X, BoutDeux.StartPoint.Y), 0, 0, 0)
        'le second point
        ToleInf.AddVertexAt(ToleInf.NumberOfVertices, New Point2d(BoutUn.StartPoint.X, BoutUn.StartPoint.Y), 0, 0, 0)

        LinkFirstLast = New Line(BoutUn.EndPoint, BoutDeux.EndPoint)
        BoutDr(0) = BoutUn
        BoutDr(1) = BoutDeux
        BoutDr(2) = LinkFirstLast

        ToleInf.JoinEntities(BoutDr)
        LFF.ToleInf = ToleInf
        '----------------------------------------------------------------------------------------------------------------------------
        'ON CALCULE NOS HATCHINGS

        Contour_Hatch = New Polyline()
        With Contour_Hatch
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_HG.X, LFF.Pt_HG.Y), 0, 0, 0)
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_HD.X, LFF.Pt_HD.Y), 0, 0, 0)
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_BD.X, LFF.Pt_BD.Y), 0, 0, 0)
          .AddVertexAt(.NumberOfVertices, New Point2d(LFF.Pt_BG.X, LFF.Pt_BG.Y), 0, 0, 0)
          .Closed = True
        End With

        BlcTabRec.AppendEntity(Contour_Hatch)
        Trans.AddNewlyCreatedDBObject(Contour_Hatch, True)
        collIds = New ObjectIdCollection
        collIds.Add(Contour_Hatch.ObjectId)
        'définition du hatch
        '=================================================================================================================
        HatchFF = New Hatch()
        'ajout du hatch dans la base
        BlcTabRec.AppendEntity(HatchFF)
        ' The hatch is added to the database before Associative, the pattern and the loop are
        ' set. The boundary polyline is appended first so its ObjectId exists for AppendLoop.
        ' Reordering these steps loses the associativity.
        Trans.AddNewlyCreatedDBObject(HatchFF, True)
        'on définit les propriétés du hatch
        '----------------------------------
        HatchFF.Associative = True 'a associatif
        HatchFF.PatternScale = 5 'échelle du motif de hachures est de 5
        HatchFF.ColorIndex = 6
        'de type "ANSI31" (voir l'aide ce la SDK autocad 2007)
        HatchFF.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31")
        'pour l'associativité, on doit spécifier quelques options de bords
        'on ajoute un coutour à notre hatch

        HatchFF.AppendLoop(HatchLoopTypes.Default, collIds)
        'on  matérialise les modifications de motif ou de contour et on voit le
        'rendu du hatch 
        HatchFF.EvaluateHatch(True)

        ' This holds the ObjectId of the boundary polyline, not of HatchFF.
        LFF.Hatch_Elev = Contour_Hatch.ObjectId

        'On doit relancer l'attribution de nos données de l'arcflotant.
        ColElLFfoul.Item(i) = LFF

        ' Plates and starter outlines are added only after the hatch. Each new entity must be
        ' appended to BlcTabRec and registered with Trans exactly once.
        BlcTabRec.AppendEntity(ToleVD)
        Trans.AddNewlyCreatedDBObject(ToleVD, True)
        BlcTabRec.AppendEntity(ToleInf)
        Trans.AddNewlyCreatedDBObject(ToleInf, True)
        BlcTabRec.AppendEntity(Lg_Cr)
        Trans.AddNewlyCreatedDBObject(Lg_Cr, True)
        BlcTabRec.AppendEntity(Pl_Cr00)
        Trans.AddNewlyCreatedDBObject(Pl_Cr00, True)
      ElseIf TypeOf ColElLFfoul.Item(i) Is LgFl Then
        LgDroit = ColElLFfoul.Item(i)

        ' The first straight segment is placed from the floor line Lg_Sol_JEU_ID rather than
        ' from a predecessor. When NbTotSeg is 1, this branch handles the only segment, so
        ' Ordre.Dernier is never used.
        If LgDroit.NumOrdre = 0 Then

          ColElLFfoul.Item(i) = Calcul_Insertion_Droit(LgDroit, Lg_Sol_JEU_ID, Ordre.Premier)
          Pt_Fin_Lim_Plt_Ht = LgDroit.Pt_HD
          Pt_Fin_Lim_Plt_Bs = LgDroit.Pt_BD
        Else

          ' NumOrdre + 1 = NbTotSeg marks the last segment. Its end points overwrite those set
          ' by segment 0, so they record where the stringer ends.
          If (NbTotSeg = LgDroit.NumOrdre + 1) Then

            ' Late bound like arcF1, so the previous element must expose Lg_Fin.
            arcF2 = (ColElLFfoul.Item(LgDroit.NumOrdre - 1))
            'Ce qu'il faut savoir c'est que cette fonction recalcule 
            'la géométrie du deuxième arc-fils à partir du premier
            'et que donc il est préférable de renouveler le retour 
            'de cette fonction dans la collection en tout premier lieu
            'ceci pour ne pas oublier
            LgDroit = Calcul_Insertion_Droit(LgDroit, arcF2.Lg_Fin, Ordre.Dernier) 'Class forcément LgFl
            ' These are read after LgDroit is reassigned, so they come from the recomputed
            ' segment.
            Pt_Fin_Lim_Plt_Ht = LgDroit.Pt_HD
            Pt_Fin_Lim_Plt_Bs = LgDroit.Pt_BD
            ColElLFfoul.Item(i) = LgDroit
          Else
            arcF2 = (ColElLFfoul.Item(LgDroit.NumOrdre - 1))
            'Ce qu'il faut savoir c'est que cette fonction recalcule 
            'la géométrie du deuxième arc-fils à partir du premier
            'et que donc il est préférable de renouveler le retour 
            'de cette fonction dans la collection en tout premier lieu
            'ceci pour ne pas oublier
            ColElLFfoul.Item(i) = Calcul_Insertion_Droit(LgDroit, arcF2.Lg_Fin, Ordre.Intermédiaire) 'Class forcément LgFl
          End If
        End If
      End If ' de la deuxième demi-boucle (pour les segments droits)
    Next

  End Sub

End Class
