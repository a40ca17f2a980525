' Moves a generated stringer drawing from the base point Pt_Base to a picked point, lays the flat
' support blanks out in their own block under it, labels and frames both blocks, and returns a
' ResultBuffer that describes what was placed. A single displacement is applied first to entities
' opened through Trans, then to in-memory platines, the ColElLFfoul elements, the profile curves
' and the support parts, and most of the in-memory ones are appended to BlcTabRec along the way.
' The support blanks are then shifted a second time so their frame sits below the main frame.
' Class fields such as colVD, dbColMarchLgfoul, ColElLFfoul, the platine points and the text
' anchors are rewritten in place, so after the call they hold the moved values. The method needs
' an active Trans and a writable BlcTabRec.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Geometry
Partial Public Class LimonCentral
    ''' <summary>
    ''' Ptclic is the destination, and every point and entity handled here is shifted by the vector
    ''' from Pt_Base to Ptclic. The returned buffer is a run of top-level lists, each opened by a
    ''' one-item tag list: one per ColElLFfoul element, then VD (only when colVD has entries), PLT,
    ''' TXT (unless ColElLFfoul holds exactly one element) and SUP.
    ''' </summary>
    Private Function DeplaceRetourne(ByVal Ptclic As Point3d) As ResultBuffer
        Dim Ptendroitsystem As Point3d
        Dim Ptendroitpolyligne As Point3d
        Dim lgxminmarchfoul As Double
        Dim lgxmaxmarchfoul As Double
        Dim lgyminmarchfoul As Double
        Dim lgymaxmarchfoul As Double
        Dim lgzmaxmarchfoul As Double
        Dim lgzminmarchfoul As Double
        Dim lgJeu As Line
        Dim lgSsmarche As Line
        Dim lgSol As Line
        Dim MatDeplacement As Matrix3d
        Dim MatRot As Matrix3d
        Dim objpolymarchdep As DBObjectCollection
        Dim lgxmaxsup As Double
        Dim lgymaxsup As Double
        Dim lgzmaxsup As Double
        Dim lgxminsup As Double
        Dim lgyminsup As Double
        Dim lgzminsup As Double
        Dim plinfos As Polyline
        Dim vect As Vector3d
        Dim ptmin2d As Point2d
        Dim TbDonnee As ResultBuffer = New ResultBuffer()
        Dim hauteurtexttitre, couleurtexte, hauteuredev As Double
        Dim textedroit, textecourbe, textedevsupports, texteeclate, textevuedessus, textedevlimon As String
        Dim TxtDev, TxtDevLimon, TxtVue, Titre As DBText
        Dim textstylestandard As TextStyleTableRecord
        Dim textstylefound As TextStyleTableRecord
        Dim pllast As Polyline

        Dim TextStylTable As TextStyleTable


        Dim VectNorm As Vector3d = New Vector3d(0, 0, 0)


        ' Example: Pt_Base (0,0,0) and Ptclic (5000,-2000,0) give the vector (5000,-2000,0), so
        ' MatDeplacement adds that offset to every point it transforms, with no rotation or
        ' scaling.
        VectNorm = Pt_Base.GetVectorTo(Ptclic)
        MatDeplacement = Matrix3d.Displacement(VectNorm)

        ' objpolymarchdep gathers the moved entities of the main drawing. Its extents later size
        ' the main frame and fix where the support block goes, so an entity left out of it can
        ' fall outside that frame.
        objpolymarchdep = New DBObjectCollection
        ' Pass based line points

        lgSol = Trans.GetObject(Lg_Sol_ID, OpenMode.ForWrite)
        ' These lines and the flight polyline already have ObjectIds and are opened for write, so
        ' TransformBy edits them in the database directly and they are not appended again.
        lgSol.TransformBy(MatDeplacement)
        objpolymarchdep.Add(lgSol)

        'Pass JEU line points
        lgJeu = Trans.GetObject(Lg_Sol_JEU_ID, OpenMode.ForWrite)
        lgJeu.TransformBy(MatDeplacement)
        objpolymarchdep.Add(lgJeu)
        'Pass Sous marche line points
        lgSsmarche = Trans.GetObject(Lg_SousMarchesJEU_ID, OpenMode.ForWrite)
        lgSsmarche.TransformBy(MatDeplacement)
        objpolymarchdep.Add(lgSsmarche)
        Dim plvolee As Polyline
        plvolee = Trans.GetObject(Poly_Marches_ID, OpenMode.ForWrite)
        plvolee.TransformBy(MatDeplacement)
        objpolymarchdep.Add(plvolee)

        ' Pass haut et bas mil des palpeur-ecarteurs
        If ColParams("S_FIX_PLT_HT_FLG") = 1 Then
            ' The platines are moved before they are appended to BlcTabRec, so each one enters the
            ' database already at its displaced position.
            Platine_Basse_EL.TransformBy(MatDeplacement)
            Platine_Basse_VD.TransformBy(MatDeplacement)
            objpolymarchdep.Add(Platine_Basse_EL)
            objpolymarchdep.Add(Platine_Basse_VD)
            BlcTabRec.AppendEntity(Platine_Basse_EL)
            Trans.AddNewlyCreatedDBObject(Platine_Basse_EL, True)
            BlcTabRec.AppendEntity(Platine_Basse_VD)
            Trans.AddNewlyCreatedDBObject(Platine_Basse_VD, True)
            'trouver les point cass de la platine basse
            Dim Entrerivetbasse As Double
            Entrerivetbasse = ColParams("S_FIX_PLT_ENTRPERC")
            Dim colerbas As DBObjectCollection
            ' The first curve from offsetting the moved Platine_Basse_VD by S_FIX_PLT_ENTRPERC
            ' must be a polyline with at least four vertices. Its first four vertices become the
            ' machining points. The offset curve is only read here and is never appended.
            colerbas = Platine_Basse_VD.GetOffsetCurves(Entrerivetbasse)

            Dim platine_blanche As Polyline
            platine_blanche = colerbas.Item(0)
            Plt_Bas_PT_Usi1 = platine_blanche.GetPoint3dAt(0)
            Plt_Bas_PT_Usi2 = platine_blanche.GetPoint3dAt(1)
            Plt_Bas_PT_Usi3 = platine_blanche.GetPoint3dAt(2)
            Plt_Bas_PT_Usi4 = platine_blanche.GetPoint3dAt(3)
        Else
            ' Point3d is a structure and TransformBy returns a new value, so the assignment back
            ' is what actually moves the stored point.
            Std_Pt_BasMil_El = Std_Pt_BasMil_El.TransformBy(MatDeplacement)
            Std_Pt_Bas_VD = Std_Pt_Bas_VD.TransformBy(MatDeplacement)
        End If

        If ColParams("S_FIX_PLT_HT_FLG-2") = 1 Then
            ' The upper platine is handled the same way as the lower one, driven by the parameters
            ' with the -2 suffix.
            Platine_Haute_EL.TransformBy(MatDeplacement)
            Platine_Haute_VD.TransformBy(MatDeplacement)
            objpolymarchdep.Add(Platine_Haute_EL)
            objpolymarchdep.Add(Platine_Haute_VD)
            BlcTabRec.AppendEntity(Platine_Haute_EL)
            Trans.AddNewlyCreatedDBObject(Platine_Haute_EL, True)
            BlcTabRec.AppendEntity(Platine_Haute_VD)
            Trans.AddNewlyCreatedDBObject(Platine_Haute_VD, True)
            'trouver les point cass de la platine haute
            Dim Entrerivethaut As Double
            Entrerivethaut = ColParams("S_FIX_PLT_ENTRPERC-2")
            Dim colerhaut As DBObjectCollection
            colerhaut = Platine_Haute_VD.GetOffsetCurves(Entrerivethaut)

            Dim platine_blanchehaut As Polyline
            platine_blanchehaut = colerhaut.Item(0)
            Plt_Hte_PT_Usi1 = platine_blanchehaut.GetPoint3dAt(0)
            Plt_Hte_PT_Usi2 = platine_blanchehaut.GetPoint3dAt(1)
            Plt_Hte_PT_Usi3 = platine_blanchehaut.GetPoint3dAt(2)
            Plt_Hte_PT_Usi4 = platine_blanchehaut.GetPoint3dAt(3)
        Else
            Std_Pt_HautMil_El = Std_Pt_HautMil_El.TransformBy(MatDeplacement)
            Std_Pt_Haut_VD = Std_Pt_Haut_VD.TransformBy(MatDeplacement)
        End If

        'Pass Ligne de foulee courbe ( pieds droits  et  path )
        For ielcourbe = 0 To ColElLFfoul.Count - 1 Step 1
            ' Only ArcFl and LgFl elements are moved here, and an element of any other type is
            ' left where it is.
            If TypeOf (ColElLFfoul(ielcourbe)) Is ArcFl Then
                Dim lgffoulcourbe As ArcFl = CType(ColElLFfoul(ielcourbe), ArcFl)
                Dim haupolyelev As Polyline

                ' Hatch_Elev and Lg_Fin hold ObjectIds and are opened for write, while the other
                ' ArcFl members are entities that are transformed directly.
                haupolyelev = Trans.GetObject(lgffoulcourbe.Hatch_Elev, OpenMode.ForWrite)
                haupolyelev.TransformBy(MatDeplacement)
                objpolymarchdep.Add(haupolyelev)


                Dim lgafin As Line
                lgafin = Trans.GetObject(lgffoulcourbe.Lg_Fin, OpenMode.ForWrite)
                lgafin.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgafin)

                'lg ext 

                lgffoulcourbe.Gab_RoulageExt.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.Gab_RoulageExt)

                '''lg interieur
                lgffoulcourbe.Gab_RoulageInt.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.Gab_RoulageInt)

                'tolerance inferieur
                lgffoulcourbe.ToleInf.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.ToleInf)


                'tolerance superieure

                lgffoulcourbe.ToleSup.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.ToleSup)

                'pass bas lg fin
                lgffoulcourbe.Pl_00.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.Pl_00)


                lgffoulcourbe.PL_10.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.PL_10)

                'raidisseur
                lgffoulcourbe.Raid_PL.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.Raid_PL)

                ' passer le cerclage  courbe
                lgffoulcourbe.offset10_LG_DR_Dep.TransformBy(MatDeplacement)
                ' The offset10 and offset00 curves are appended after they are moved, so their
                ' ObjectIds exist by the time the result buffer records them.
                objpolymarchdep.Add(lgffoulcourbe.offset10_LG_DR_Dep)
                BlcTabRec.AppendEntity(lgffoulcourbe.offset10_LG_DR_Dep)
                Trans.AddNewlyCreatedDBObject(lgffoulcourbe.offset10_LG_DR_Dep, True)

                lgffoulcourbe.offset10_LG_GC_Dep.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.offset10_LG_GC_Dep)
                BlcTabRec.AppendEntity(lgffoulcourbe.offset10_LG_GC_Dep)
                Trans.AddNewlyCreatedDBObject(lgffoulcourbe.offset10_LG_GC_Dep, True)

                'passer le bandage d'extremite 
                lgffoulcourbe.offset00_LG_DR_Dep.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.offset00_LG_DR_Dep)

                BlcTabRec.AppendEntity(lgffoulcourbe.offset00_LG_DR_Dep)
                Trans.AddNewlyCreatedDBObject(lgffoulcourbe.offset00_LG_DR_Dep, True)

                lgffoulcourbe.offset00_LG_GC_Dep.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgffoulcourbe.offset00_LG_GC_Dep)
                BlcTabRec.AppendEntity(lgffoulcourbe.offset00_LG_GC_Dep)
                Trans.AddNewlyCreatedDBObject(lgffoulcourbe.offset00_LG_GC_Dep, True)

                'pass le numero du raidisseur

                lgffoulcourbe.Raid_Pt_Insert_NB = lgffoulcourbe.Raid_Pt_Insert_NB.TransformBy(MatDeplacement)
                ' The element is written back so that ColElLFfoul holds the moved points,
                ' including Raid_Pt_Insert_NB, for the labelling and buffer loops below.
                ColElLFfoul.Item(ielcourbe) = lgffoulcourbe

            ElseIf TypeOf (ColElLFfoul(ielcourbe)) Is LgFl Then
                Dim lgflDroit As LgFl = CType(ColElLFfoul(ielcourbe), LgFl)
                lgflDroit.Pt_BD = lgflDroit.Pt_BD.TransformBy(MatDeplacement)
                lgflDroit.Pt_BG = lgflDroit.Pt_BG.TransformBy(MatDeplacement)
                lgflDroit.Pt_HD = lgflDroit.Pt_HD.TransformBy(MatDeplacement)
                lgflDroit.Pt_HG = lgflDroit.Pt_HG.TransformBy(MatDeplacement)

                Dim lgafin As Line
                lgafin = Trans.GetObject(lgflDroit.Lg_Fin, OpenMode.ForWrite)
                lgafin.TransformBy(MatDeplacement)
                objpolymarchdep.Add(lgafin)

                ColElLFfoul.Item(ielcourbe) = lgflDroit


            End If
        Next

        'passer le profil

        Dim colprofil As DBObjectCollection = New DBObjectCollection

        ' Only curves other than Foul are moved and appended. Non-curve objects and Foul itself
        ' drop out, because colprofil replaces dbColMarchLgfoul below.
        For Each objprofil As DBObject In dbColMarchLgfoul
            If TypeOf (objprofil) Is Curve Then
                If Not Foul.Equals(objprofil) Then

                    Dim curveprofil As Curve = objprofil
                    curveprofil.TransformBy(MatDeplacement)
                    colprofil.Add(curveprofil)
                    objpolymarchdep.Add(curveprofil)
                    BlcTabRec.AppendEntity(curveprofil)
                    Trans.AddNewlyCreatedDBObject(curveprofil, True)
                End If

            End If
        Next

        ' Clearing the old collection does not touch colprofil, which becomes the new
        ' dbColMarchLgfoul holding only the moved curves.
        dbColMarchLgfoul.Clear()
        dbColMarchLgfoul = colprofil

        Dim objcolbf As DBObjectCollection = New DBObjectCollection

        ' Foul is not moved by this method, so its exploded pieces sit at the original position.
        ' Each bar outline built from them is therefore moved on its own before it is appended,
        ' and the line endpoints are moved when colVD is rebuilt.
        Foul.Explode(objcolbf)


        For Each objcurve As Curve In objcolbf

            If TypeOf (objcurve) Is Arc Then
                Dim arcfoul As Arc = objcurve
                ' Offsetting the arc by plus and minus Prof_Lg/2 gives two concentric arcs one
                ' Prof_Lg apart, one on each side of the centre arc. With Prof_Lg 40, each lies 20
                ' from it.
                Dim ColDecalListPo As DBObjectCollection = arcfoul.GetOffsetCurves(Prof_Lg / 2)
                Dim arcextfoul As Arc = ColDecalListPo(0)
                Dim ColDecalListMa As DBObjectCollection = arcfoul.GetOffsetCurves(-(Prof_Lg / 2))
                Dim arcintfoul As Arc = ColDecalListMa(0)
                Dim p As Polyline = New Polyline

                ' The polyline starts as one segment from the start of the inner offset arc to the
                ' start of the outer one. JoinEntities then adds the outer arc, the closing line
                ' between the arc end points and the inner arc, which meet end to end back at the
                ' inner start point.
                p.AddVertexAt(p.NumberOfVertices, New Point2d(arcintfoul.StartPoint.X, arcintfoul.StartPoint.Y), 0, 0, 0)
                p.AddVertexAt(p.NumberOfVertices, New Point2d(arcextfoul.StartPoint.X, arcextfoul.StartPoint.Y), 0, 0, 0)
                Dim lginterm As Line = New Line(arcextfoul.EndPoint, arcintfoul.EndPoint)

                Dim Bouts(2) As Curve
                Bouts(0) = arcextfoul
                Bouts(1) = arcintfoul
                Bouts(2) = lginterm
                p.JoinEntities(Bouts)
                ' The outline is moved and appended before the hatch is built, because AppendLoop
                ' needs its ObjectId and that id exists only once the polyline is in the database.
                p.TransformBy(MatDeplacement)
                BlcTabRec.AppendEntity(p)
                Trans.AddNewlyCreatedDBObject(p, True)

                'Hatchage du barreaux

                Dim collol As New ObjectIdCollection
                collol.Add(p.ObjectId)

                Dim hatchobjbar As New Hatch
                BlcTabRec.AppendEntity(hatchobjbar)
                Trans.AddNewlyCreatedDBObject(hatchobjbar, True)
                ' The hatch is appended first so it is database-resident, and Associative is set
                ' before AppendLoop so the hatch stays tied to the boundary polyline.
                hatchobjbar.Associative = True
                hatchobjbar.PatternScale = 5

                hatchobjbar.ColorIndex = 6
                hatchobjbar.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31")
                hatchobjbar.AppendLoop(HatchLoopTypes.Default, collol)
                hatchobjbar.EvaluateHatch(True)


            ElseIf TypeOf (objcurve) Is Line Then
                Dim Lignedroite As Line = objcurve
                ' Straight pieces of Foul are only recorded as start-to-end pairs in colVD, keyed
                ' by start point. A second line with the same start point makes Add throw.
                colVD.Add(Lignedroite.StartPoint, Lignedroite.EndPoint)
            End If
        Next


        ' Dictionary keys cannot be changed in place, so the moved pairs are copied into a new
        ' dictionary that then replaces colVD. Every entry is moved, including any entries colVD
        ' already held before this call.
        Dim colVDTransf As Dictionary(Of Point3d, Point3d) = New Dictionary(Of Point3d, Point3d)

        For Each objdicVdCroi In colVD
            Dim ptcroi1 As Point3d = objdicVdCroi.Key
            Dim ptcroi2 As Point3d = objdicVdCroi.Value
            ptcroi1 = ptcroi1.TransformBy(MatDeplacement)
            ptcroi2 = ptcroi2.TransformBy(MatDeplacement)
            colVDTransf.Add(ptcroi1, ptcroi2)
        Next


        colVD = colVDTransf


        ' These label anchors are Point3d fields, so each one is reassigned with its moved value
        ' before it is written to the TXT list.
        Txt_Raid_Nb = Txt_Raid_Nb.TransformBy(MatDeplacement)
        Txt_Raid = Txt_Raid.TransformBy(MatDeplacement)
        Txt_Lim_EXT = Txt_Lim_EXT.TransformBy(MatDeplacement)
        Txt_Lim_INT = Txt_Lim_INT.TransformBy(MatDeplacement)
        Txt_Lim_SUP = Txt_Lim_SUP.TransformBy(MatDeplacement)
        Txt_Lim_INF = Txt_Lim_INF.TransformBy(MatDeplacement)

        Txt_Gab_Ext = Txt_Gab_Ext.TransformBy(MatDeplacement)
        Txt_Gab_Int = Txt_Gab_Int.TransformBy(MatDeplacement)

        ' colsuvpltmarchsansVC collects only each support's unfolded plate and its four reference
        ' stubs. The VC polylines are appended but kept out of it, so they do not get the second
        ' shift below and do not widen the support frame.
        Dim colsuvpltmarchsansVC As DBObjectCollection = New DBObjectCollection
        Dim platmarche As Polyline
        Dim plmarchevc As Polyline
        Dim lgdrtmarche2 As Line
        Dim lgdrtmarche3 As Line
        Dim lgnzmarche2 As Line
        Dim lgnzmarche3 As Line
        Dim polyplatsup As Polyline

        'Du moment que on a la collection des supports on va appliquer un foreach

        For Each supdep In ColSupportDep.Values

            ' Ordre.Palier picks the branch here, and the same test is repeated when the SUP list
            ' is written, so the two places must stay in step.
            If Not supdep.Ordre = LimonCentral.Ordre.Palier Then
                'Deplacer tous les elements du support

                supdep.DéplaceTousEléments(MatDeplacement)
                'Tracer la platine support
                platmarche = supdep.Pl_Sup_Dépliée
                colsuvpltmarchsansVC.Add(platmarche)
                ' The ObjectIds returned by AppendEntity are stored on the support so the SUP list
                ' can refer to the plate and the stubs.
                supdep.ObjID_Pl_Sup_Déplié = BlcTabRec.AppendEntity(platmarche)
                Trans.AddNewlyCreatedDBObject(platmarche, True)

                'tracer les lignes de reperage
                'tracer la ligne de repere de dos de marche
                ' The reference marks are stubs 60 long at each end of Lg_Dm, not the full line.
                ' On a Line the parameter runs from 0 to Length, so Length - 60 lies 60 before the
                ' end. The line must be at least 60 long.
                lgdrtmarche2 = New Line(supdep.Lg_Dm.StartPoint, supdep.Lg_Dm.GetPointAtDist(60))
                lgdrtmarche3 = New Line(supdep.Lg_Dm.EndPoint, supdep.Lg_Dm.GetPointAtParameter(supdep.Lg_Dm.Length - 60))

                colsuvpltmarchsansVC.Add(lgdrtmarche2)
                colsuvpltmarchsansVC.Add(lgdrtmarche3)
                supdep.ObjID_Lg_Dm1 = BlcTabRec.AppendEntity(lgdrtmarche2)
                Trans.AddNewlyCreatedDBObject(lgdrtmarche2, True)
                supdep.ObjID_Lg_Dm2 = BlcTabRec.AppendEntity(lgdrtmarche3)
                Trans.AddNewlyCreatedDBObject(lgdrtmarche3, True)

                'ligne de repere de nez de marche 
                ' These are the same 60-long stubs, taken at both ends of Lg_Nm.
                lgnzmarche2 = New Line(supdep.Lg_Nm.StartPoint, supdep.Lg_Nm.GetPointAtDist(60))
                lgnzmarche3 = New Line(supdep.Lg_Nm.EndPoint, supdep.Lg_Nm.GetPointAtParameter(supdep.Lg_Nm.Length - 60))

                colsuvpltmarchsansVC.Add(lgnzmarche2)
                colsuvpltmarchsansVC.Add(lgnzmarche3)
                supdep.ObjID_Lg_Nm1 = BlcTabRec.AppendEntity(lgnzmarche2)
                Trans.AddNewlyCreatedDBObject(lgnzmarche2, True)
                supdep.ObjID_Lg_Nm2 = BlcTabRec.AppendEntity(lgnzmarche3)
                Trans.AddNewlyCreatedDBObject(lgnzmarche3, True)

                ' The VC outlines are appended at the once-displaced position, and their ids are
                ' kept for the buffer.
                polyplatsup = supdep.Pl_SuppotVC
                supdep.ObjID_SupportMarcheVC = BlcTabRec.AppendEntity(polyplatsup)
                Trans.AddNewlyCreatedDBObject(polyplatsup, True)

                plmarchevc = supdep.Pl_MarcheVC
                supdep.ObjID_MarcheVC = BlcTabRec.AppendEntity(plmarchevc)
                Trans.AddNewlyCreatedDBObject(plmarchevc, True)
            Else
                ' Palier supports only move their elements through DéplaceElémentsPalier and
                ' append Pl_MarcheVC. Their plate and stub ids are never set here, and the SUP
                ' list writes only their number and order.
                Dim polyplatsupPalier As Polyline
                polyplatsupPalier = supdep.Pl_MarcheVC
                supdep.DéplaceElémentsPalier(MatDeplacement)
                supdep.ObjID_MarcheVC = BlcTabRec.AppendEntity(polyplatsupPalier)
                Trans.AddNewlyCreatedDBObject(polyplatsupPalier, True)
            End If
        Next


        Dim Exteminf As Extents3d
        ' The main frame is the extents of everything in objpolymarchdep plus 500 on every side,
        ' flattened to Z 0. Example: extents (0,0)-(3000,1000) become (-500,-500)-(3500,1500).
        Exteminf = Ces_Geometrie.Ces_Trigonométrique.Calcul_Encombrement_Collection_Entity(objpolymarchdep)

        'Defining max and min points with a margin around the moved elements
        lgxmaxmarchfoul = Exteminf.MaxPoint.X + 500
        lgymaxmarchfoul = Exteminf.MaxPoint.Y + 500
        lgzmaxmarchfoul = 0

        lgxminmarchfoul = Exteminf.MinPoint.X - 500
        lgyminmarchfoul = Exteminf.MinPoint.Y - 500
        lgzminmarchfoul = 0
        Exteminf = New Extents3d(New Point3d(lgxminmarchfoul, lgyminmarchfoul, lgzminmarchfoul), New Point3d(lgxmaxmarchfoul, lgymaxmarchfoul, lgzmaxmarchfoul))

        Dim extenpldep As Extents3d
        extenpldep = Ces_Geometrie.Ces_Trigonométrique.Calcul_Encombrement_Collection_Entity(colsuvpltmarchsansVC)

        ' The support frame margins differ by side: 200 left and right, 500 above and 100 below.
        ' Example: plate extents (0,0)-(2000,800) become (-200,-100)-(2200,1300).
        lgxmaxsup = extenpldep.MaxPoint.X + 200
        lgymaxsup = extenpldep.MaxPoint.Y + 500
        lgzmaxsup = 0
        lgxminsup = extenpldep.MinPoint.X - 200
        lgyminsup = extenpldep.MinPoint.Y - 100
        lgzminsup = 0
        extenpldep = New Extents3d(New Point3d(lgxminsup, lgyminsup, lgzminsup), New Point3d(lgxmaxsup, lgymaxsup, lgzmaxsup))
        'calculate the corner points and from them the vector of translation
        Ptendroitsystem = Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautGauche(Exteminf)

        ' Ptendroitsystem anchors the main title and Ptendroitpolyligne anchors the support block
        ' and its title. Both are taken before the widening below, which changes only maximum X.
        Ptendroitpolyligne = Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasGauche(Exteminf)


        ' vect runs from the support frame's Calcul_Pt_HautGauche corner to the main frame's
        ' Calcul_Pt_BasGauche corner, so applying it lays the first corner on the second. MatRot
        ' is built with Matrix3d.Displacement, so it only translates.
        vect = Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautGauche(extenpldep).GetVectorTo(Ptendroitpolyligne)

        'calculate the translation matrix
        MatRot = Matrix3d.Displacement(vect)
        ' Extents3d.TransformBy changes the local value in place, so the frame now matches where
        ' the support entities are about to go.
        extenpldep.TransformBy(MatRot)
        Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasGauche(extenpldep).TransformBy(MatRot)

        'translate ALL element

        For Each objtranslate As Entity In colsuvpltmarchsansVC

            ' This second shift reaches only the entities in colsuvpltmarchsansVC. They were
            ' appended in this transaction, so the ObjectIds stored on the supports still point at
            ' them.
            objtranslate.TransformBy(MatRot)

        Next

        ' Both frames end up with the same maximum X, taken from whichever reaches further right.
        ' Example: a main max X of 3500 and a support max X of 2900 widen the support frame to
        ' 3500.
        If Exteminf.MaxPoint.X > extenpldep.MaxPoint.X Then
            extenpldep = New Extents3d(extenpldep.MinPoint, New Point3d(Exteminf.MaxPoint.X, extenpldep.MaxPoint.Y, extenpldep.MaxPoint.Z))


        Else
            Exteminf = New Extents3d(Exteminf.MinPoint, New Point3d(extenpldep.MaxPoint.X, Exteminf.MaxPoint.Y, Exteminf.MaxPoint.Z))

        End If

        ' Height 150 and ACI color 4 are shared by the headings, while the per-element labels
        ' below use height 100.
        hauteurtexttitre = 150
        couleurtexte = 4


        texteeclate = "Eclaté des parties courbes du limon"
        textedroit = "Droit"
        textecourbe = "Courbe"
        textevuedessus = "Vue de dessus"
        textedevlimon = "Développé du limon à la ligne de foulée"
        textedevsupports = "Développés des supports de marche"
        Titre = New DBText
        TxtVue = New DBText
        TxtDevLimon = New DBText

        TextStylTable = CType(Trans.GetObject(DataBd.TextStyleTableId, OpenMode.ForRead), TextStyleTable)


        ' The loop keeps the last record named Standard. That record is used only when the table
        ' Has Standard, and otherwise each text takes the database defaults.
        For Each elem As ObjectId In TextStylTable

            textstylefound = CType(Trans.GetObject(elem, OpenMode.ForRead), TextStyleTableRecord)

            If textstylefound.Name = "Standard" Then
                textstylestandard = textstylefound

            End If
        Next

        If TextStylTable.Has("Standard") Then

            Titre.TextStyleId = textstylestandard.ObjectId
        Else


            Titre.SetDatabaseDefaults()

        End If
        Titre.ColorIndex = CInt(couleurtexte)
        Titre.Height = hauteurtexttitre
        ' With TextLeft and TextTop, the text is placed by AlignmentPoint rather than Position, so
        ' each heading hangs down and to the right from that point.
        Titre.HorizontalMode = TextHorizontalMode.TextLeft
        Titre.VerticalMode = TextVerticalMode.TextTop

        ' The clones inherit Titre's style, color, height and alignment modes, so those must be
        ' set before cloning. The DBText made earlier for TxtDevLimon is replaced here.
        TxtDevLimon = Titre.Clone
        TxtDev = Titre.Clone




        ' TxtDev sits 10 right and 10 down from the main frame's Calcul_Pt_BasGauche corner, which
        ' is where vect placed the support frame's corner, so it heads the support block.
        TxtDev.AlignmentPoint = New Point3d(Ptendroitpolyligne.X + 10, Ptendroitpolyligne.Y - 10, Ptendroitpolyligne.Z)

        TxtDev.TextString = textedevsupports


        ' Titre heads the main frame, 10 in and 10 down from its Calcul_Pt_HautGauche corner.
        Titre.AlignmentPoint = New Point3d(Ptendroitsystem.X + 10, Ptendroitsystem.Y - 10, Ptendroitsystem.Z)

        Titre.TextString = texteeclate

        BlcTabRec.AppendEntity(Titre)
        Trans.AddNewlyCreatedDBObject(Titre, True)



        BlcTabRec.AppendEntity(TxtDev)
        Trans.AddNewlyCreatedDBObject(TxtDev, True)

        'txt courbure pour chaque element
        hauteuredev = 100

        ' Every element that is not an ArcFl is cast to LgFl here, so ColElLFfoul must hold only
        ' those two types. The labels are placed from the Lg_Fin lines that were moved above.
        For iarrondit = 0 To ColElLFfoul.Count - 1 Step 1

            If TypeOf (ColElLFfoul.Item(iarrondit)) Is ArcFl Then
                Dim lgffoulcourbe As ArcFl = CType(ColElLFfoul(iarrondit), ArcFl)


                Dim TxtCourbe As DBText = New DBText
                If TextStylTable.Has("Standard") Then

                    TxtCourbe.TextStyleId = textstylestandard.ObjectId
                Else
                    TxtCourbe.SetDatabaseDefaults()
                End If


                TxtCourbe.TextString = textecourbe

                TxtCourbe.ColorIndex = 6
                TxtCourbe.Height = hauteuredev
                ' The 90-degree rotation, converted to radians, turns the label vertical. With the
                ' default alignment, Position is the insertion point, 100 left of and 10 above the
                ' Lg_Fin start point. Curved parts use color 6 and straight parts use color 3.
                TxtCourbe.Rotation = Ces_Geometrie.Ces_Trigonométrique.ConversionDegreRadian(90)
                Dim LignCourbebase As Line = Trans.GetObject(lgffoulcourbe.Lg_Fin, OpenMode.ForRead)

                TxtCourbe.Position = New Point3d(LignCourbebase.StartPoint.X - 100, LignCourbebase.StartPoint.Y + 10, LignCourbebase.StartPoint.Z)
                BlcTabRec.AppendEntity(TxtCourbe)
                Trans.AddNewlyCreatedDBObject(TxtCourbe, True)

            Else
                Dim lgffoulDroit As LgFl = CType(ColElLFfoul(iarrondit), LgFl)
                Dim TxtDroit As DBText = New DBText
                If TextStylTable.Has("Standard") Then

                    TxtDroit.TextStyleId = textstylestandard.ObjectId
                Else
                    TxtDroit.SetDatabaseDefaults()
                End If


                TxtDroit.TextString = textedroit

                TxtDroit.ColorIndex = 3
                TxtDroit.Height = hauteuredev
                TxtDroit.Rotation = Ces_Geometrie.Ces_Trigonométrique.ConversionDegreRadian(90)
                Dim LignCourbebase As Line = Trans.GetObject(lgffoulDroit.Lg_Fin, OpenMode.ForRead)

                TxtDroit.Position = New Point3d(LignCourbebase.StartPoint.X - 100, LignCourbebase.StartPoint.Y + 10, LignCourbebase.StartPoint.Z)
                BlcTabRec.AppendEntity(TxtDroit)
                Trans.AddNewlyCreatedDBObject(TxtDroit, True)
            End If

        Next


        'passer le profil

        Dim Extinfprofidrtmarche2 As Extents3d
        Extinfprofidrtmarche2 = Ces_Geometrie.Ces_Trigonométrique.Calcul_Encombrement_Collection_Entity(dbColMarchLgfoul)

        Dim lgprof As Line
        Dim PtLAstinser As Point3d


        ' lgprof runs along the bottom edge of the moved profile's extents, from the minimum point
        ' to the maximum X at minimum Y.
        lgprof = New Line(Extinfprofidrtmarche2.MinPoint, New Point3d(Extinfprofidrtmarche2.MaxPoint.X, Extinfprofidrtmarche2.MinPoint.Y, 0))

        PtLAstinser = lgprof.GetPointAtDist(lgprof.Length / 2)

        ' The label point is the middle of that edge, lowered by 100. Example: profile extents
        ' from X 1000 to X 3000 at minimum Y 200 give (2000,100,0).
        PtLAstinser = New Point3d(PtLAstinser.X, PtLAstinser.Y - 100, 0)

        If TextStylTable.Has("Standard") Then

            TxtVue.TextStyleId = textstylestandard.ObjectId
        Else


            TxtVue.SetDatabaseDefaults()

        End If


        ' TextCenter with TextTop places the text by AlignmentPoint, so the heading is centred
        ' just under the profile.
        TxtVue.HorizontalMode = TextHorizontalMode.TextCenter
        TxtVue.VerticalMode = TextVerticalMode.TextTop

        TxtVue.TextString = textevuedessus
        TxtVue.ColorIndex = CInt(couleurtexte)
        TxtVue.Height = hauteurtexttitre
        TxtVue.Position = PtLAstinser
        TxtVue.AlignmentPoint = PtLAstinser
        BlcTabRec.AppendEntity(TxtVue)
        Trans.AddNewlyCreatedDBObject(TxtVue, True)

        'point jeu
        Dim PtMilJeu As Point3d

        ' The limon heading is centred 10 to the left of the midpoint of the moved lgJeu line, at
        ' Z 0.
        PtMilJeu = lgJeu.GetPointAtDist(lgJeu.Length / 2)
        PtLAstinser = New Point3d(PtMilJeu.X - 10, PtMilJeu.Y, 0)

        If TextStylTable.Has("Standard") Then

            TxtVue.TextStyleId = textstylestandard.ObjectId
        Else


            TxtVue.SetDatabaseDefaults()

        End If


        ' TxtDevLimon keeps the text style from the Titre clone, and its color and height are set
        ' again here.
        TxtDevLimon.HorizontalMode = TextHorizontalMode.TextCenter
        TxtDevLimon.VerticalMode = TextVerticalMode.TextTop

        TxtDevLimon.TextString = textedevlimon
        TxtDevLimon.ColorIndex = CInt(couleurtexte)
        TxtDevLimon.Height = hauteurtexttitre
        TxtDevLimon.Position = PtLAstinser
        TxtDevLimon.AlignmentPoint = PtLAstinser
        BlcTabRec.AppendEntity(TxtDevLimon)
        Trans.AddNewlyCreatedDBObject(TxtDevLimon, True)

        'tracer polyligne infos autour de la vue
        plinfos = New Polyline
        ' The red (ACI 1) frame around the main drawing uses Exteminf after widening, taking its
        ' four corners from the Calcul_Pt_* helpers in turn and closing the loop.
        ptmin2d = New Point2d(Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasGauche(Exteminf).X, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasGauche(Exteminf).Y)
        plinfos.AddVertexAt(plinfos.NumberOfVertices, ptmin2d, 0, 0, 0)
        ptmin2d = New Point2d(Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautGauche(Exteminf).X, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautGauche(Exteminf).Y)
        plinfos.AddVertexAt(plinfos.NumberOfVertices, ptmin2d, 0, 0, 0)
        ptmin2d = New Point2d(Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautDroit(Exteminf).X, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautDroit(Exteminf).Y)
        plinfos.AddVertexAt(plinfos.NumberOfVertices, ptmin2d, 0, 0, 0)
        ptmin2d = New Point2d(Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasDroit(Exteminf).X, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasDroit(Exteminf).Y)
        plinfos.AddVertexAt(plinfos.NumberOfVertices, ptmin2d, 0, 0, 0)
        plinfos.ColorIndex = 1
        plinfos.Closed = True
        BlcTabRec.AppendEntity(plinfos)
        Trans.AddNewlyCreatedDBObject(plinfos, True)

        'tracer polyligne infos autour des supports
        pllast = New Polyline
        ' The support frame uses extenpldep after its shift by MatRot and after any widening.
        ptmin2d = New Point2d(Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasGauche(extenpldep).X, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasGauche(extenpldep).Y)
        pllast.AddVertexAt(pllast.NumberOfVertices, ptmin2d, 0, 0, 0)
        ptmin2d = New Point2d(Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautGauche(extenpldep).X, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautGauche(extenpldep).Y)
        pllast.AddVertexAt(pllast.NumberOfVertices, ptmin2d, 0, 0, 0)
        ptmin2d = New Point2d(Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautDroit(extenpldep).X, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_HautDroit(extenpldep).Y)
        pllast.AddVertexAt(pllast.NumberOfVertices, ptmin2d, 0, 0, 0)
        ptmin2d = New Point2d(Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasDroit(extenpldep).X, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_BasDroit(extenpldep).Y)
        pllast.AddVertexAt(pllast.NumberOfVertices, ptmin2d, 0, 0, 0)

        pllast.Closed = True
        pllast.ColorIndex = 1

        BlcTabRec.AppendEntity(pllast)
        Trans.AddNewlyCreatedDBObject(pllast, True)

        'stocker les positions et les id dans une result buffer

        For idxcposdef = 0 To ColElLFfoul.Count - 1 Step 1

            ' An ArcFl entry is one list made of (TypeEl) (Pl_00) (PL_10) (ToleSup) (ToleInf)
            ' (Raid_PL Raid_NB Raid_Pt_Insert_NB) (Gab_RoulageExt) (Gab_RoulageInt) (offset10 DR
            ' GC) (offset00 DR GC), and a reader must follow this order.
            If TypeOf (ColElLFfoul.Item(idxcposdef)) Is ArcFl Then

                'passer les lignes de foulee

                Dim lgffoulcourbeEx As ArcFl = CType(ColElLFfoul(idxcposdef), ArcFl)

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
                TbDonnee.Add(New TypedValue(LispDataType.Text, lgffoulcourbeEx.TypeEl))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.Pl_00.ObjectId))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))


                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.PL_10.ObjectId))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.ToleSup.ObjectId))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.ToleInf.ObjectId))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.Raid_PL.ObjectId))

                ' Raid_NB is written as an Int32, and the insertion point is the one moved in the
                ' first loop.
                TbDonnee.Add(New TypedValue(LispDataType.Int32, lgffoulcourbeEx.Raid_NB))
                TbDonnee.Add(New TypedValue(LispDataType.Point3d, lgffoulcourbeEx.Raid_Pt_Insert_NB))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.Gab_RoulageExt.ObjectId))
                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.Gab_RoulageInt.ObjectId))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.offset10_LG_DR_Dep.ObjectId))
                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.offset10_LG_GC_Dep.ObjectId))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.offset00_LG_DR_Dep.ObjectId))
                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, lgffoulcourbeEx.offset00_LG_GC_Dep.ObjectId))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

            ElseIf TypeOf (ColElLFfoul.Item(idxcposdef)) Is LgFl Then


                Dim lgffoulDroit As LgFl = CType(ColElLFfoul(idxcposdef), LgFl)

                ' A LgFl entry is (TypeEl) followed by one list of the four moved corners in the
                ' order HG, BG, HD, BD, which is not the order in which they were transformed.
                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
                'on devra passer les 4 points 
                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
                TbDonnee.Add(New TypedValue(LispDataType.Text, lgffoulDroit.TypeEl))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
                TbDonnee.Add(New TypedValue(LispDataType.Point3d, lgffoulDroit.Pt_HG))
                TbDonnee.Add(New TypedValue(LispDataType.Point3d, lgffoulDroit.Pt_BG))
                TbDonnee.Add(New TypedValue(LispDataType.Point3d, lgffoulDroit.Pt_HD))
                TbDonnee.Add(New TypedValue(LispDataType.Point3d, lgffoulDroit.Pt_BD))
                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))


            End If


        Next

        ' The opening and closing markers of the VD group are both guarded by this same count
        ' test, so an empty colVD writes nothing and the lists stay balanced.
        If Not colVD.Count = 0 Then
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

            TbDonnee.Add(New TypedValue(LispDataType.Text, "VD"))

            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        End If


        '''L'add de colvd


        For Each objpr In colVD

            ' Each VD pair is written as (start end), using the moved points.
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

            TbDonnee.Add(New TypedValue(LispDataType.Point3d, objpr.Key))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, objpr.Value))
            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        Next


        If Not colVD.Count = 0 Then

            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        End If


        ' The PLT group is (PLT) followed by one list that holds a bottom entry and a top entry.
        ' PLT1 and PLT2 carry the VD and EL platine ids and then the four machining points, while
        ' STD1 and STD2 carry the middle EL point and then the VD point.
        TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
        TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
        TbDonnee.Add(New TypedValue(LispDataType.Text, "PLT"))
        TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

        If ColParams("S_FIX_PLT_HT_FLG") = 1 Then
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
            TbDonnee.Add(New TypedValue(LispDataType.Text, "PLT1"))

            TbDonnee.Add(New TypedValue(LispDataType.ObjectId, Platine_Basse_VD.ObjectId))
            TbDonnee.Add(New TypedValue(LispDataType.ObjectId, Platine_Basse_EL.ObjectId))


            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Plt_Bas_PT_Usi1))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Plt_Bas_PT_Usi2))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Plt_Bas_PT_Usi3))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Plt_Bas_PT_Usi4))

            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        Else
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
            TbDonnee.Add(New TypedValue(LispDataType.Text, "STD1"))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Std_Pt_BasMil_El))

            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Std_Pt_Bas_VD))

            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        End If


        If ColParams("S_FIX_PLT_HT_FLG-2") Then
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
            TbDonnee.Add(New TypedValue(LispDataType.Text, "PLT2"))
            TbDonnee.Add(New TypedValue(LispDataType.ObjectId, Platine_Haute_VD.ObjectId))
            TbDonnee.Add(New TypedValue(LispDataType.ObjectId, Platine_Haute_EL.ObjectId))

            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Plt_Hte_PT_Usi1))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Plt_Hte_PT_Usi2))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Plt_Hte_PT_Usi3))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Plt_Hte_PT_Usi4))


            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        Else
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
            TbDonnee.Add(New TypedValue(LispDataType.Text, "STD2"))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Std_Pt_HautMil_El))

            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Std_Pt_Haut_VD))

            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        End If


        ' The first marker closes the list of bottom and top entries, and the second closes the
        ' PLT group.
        TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        TbDonnee.Add(New TypedValue(LispDataType.ListEnd))


        'on fait la res buff pour les textes et les supports

        If Not ColElLFfoul.Count = 1 Then
            ' The TXT group holds the eight moved label anchors in a fixed order. It is skipped
            ' only when ColElLFfoul holds exactly one element, so an empty collection still gets
            ' it.
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
            TbDonnee.Add(New TypedValue(LispDataType.Text, "TXT"))

            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Txt_Raid_Nb))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Txt_Raid))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Txt_Lim_EXT))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Txt_Lim_INT))

            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Txt_Lim_SUP))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Txt_Lim_INF))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Txt_Gab_Ext))
            TbDonnee.Add(New TypedValue(LispDataType.Point3d, Txt_Gab_Int))


            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

        End If


        ' The SUP group is (SUP) followed by one list per support, in ColSupportDep.Values order.
        TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
        TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
        TbDonnee.Add(New TypedValue(LispDataType.Text, "SUP"))
        TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

        For Each supportdeP In ColSupportDep.Values

            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
            TbDonnee.Add(New TypedValue(LispDataType.ListBegin))

            TbDonnee.Add(New TypedValue(LispDataType.Text, "NUMERO"))

            ' Each support opens with (NUMERO Numero Ordre). Ordre is written as its Int32 value,
            ' which is all a reader has to tell Palier supports apart.
            TbDonnee.Add(New TypedValue(LispDataType.Int32, supportdeP.Numero))

            TbDonnee.Add(New TypedValue(LispDataType.Int32, supportdeP.Ordre))
            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
            ' Non-palier supports also get the plate id, the dos and nez stub pairs each with its
            ' fold angle as a LISP angle, and the centre of the VC step outline.
            If Not supportdeP.Ordre = LimonCentral.Ordre.Palier Then


                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
                TbDonnee.Add(New TypedValue(LispDataType.Text, "PL_SUPDEP"))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, supportdeP.ObjID_Pl_Sup_Déplié))
                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
                TbDonnee.Add(New TypedValue(LispDataType.Text, "LG_DOSMARCHE"))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, supportdeP.ObjID_Lg_Dm1))
                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, supportdeP.ObjID_Lg_Dm2))

                TbDonnee.Add(New TypedValue(LispDataType.Angle, supportdeP.VC_Ang_Plis_Dos))
                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
                TbDonnee.Add(New TypedValue(LispDataType.Text, "LG_NEZMARCHE"))

                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, supportdeP.ObjID_Lg_Nm1))
                TbDonnee.Add(New TypedValue(LispDataType.ObjectId, supportdeP.ObjID_Lg_Nm2))

                TbDonnee.Add(New TypedValue(LispDataType.Angle, supportdeP.VC_Ang_Plis_Nez))
                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))

                TbDonnee.Add(New TypedValue(LispDataType.ListBegin))
                TbDonnee.Add(New TypedValue(LispDataType.Text, "PTMCVC"))
                ' GeometricExtents is read after the outline was moved and appended, so PTMCVC is
                ' the point Calcul_Pt_Milieu gives for the moved extents.
                TbDonnee.Add(New TypedValue(LispDataType.Point3d, Ces_Geometrie.Ces_Trigonométrique.Calcul_Pt_Milieu(supportdeP.Pl_MarcheVC.GeometricExtents)))
                TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
            End If
            TbDonnee.Add(New TypedValue(LispDataType.ListEnd))
        Next

        ' This closes the SUP group, and no outer list wraps the groups in the returned buffer.
        TbDonnee.Add(New TypedValue(LispDataType.ListEnd))


        Return TbDonnee
    End Function

End Class
