Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime


Partial Public Class LimonCentral
    ''' <summary>
    ''' Members take the values 0 to 4 in declaration order, so inserting or reordering one changes
    ''' the number behind every later member.
    ''' </summary>
    Public Enum Ordre
        Premier
        Intermédiaire
        Dernier
        Palier
        Aucune
    End Enum
    ''' <summary>
    ''' As a Structure, a copy is independent: changing a field on an element read out of an array
    ''' or list leaves the stored element unchanged until it is written back. The Curve and Line
    ''' fields are still references shared by copies.
    ''' </summary>
    Public Structure LgFl
        'Entité Ligne de foulement
        Dim NumOrdre As Integer '#ORDRE#
        Dim Ent As Curve '#COURBE#
        Dim TypeEl As String '#TYPEEL#   
        Dim PointDebut As Point3d '#PASSE#
        Dim PointFin As Point3d
        Dim Longueur As Double '#LONGUEUR#
        Dim DerniereMarche As ObjectId
        Dim X As Double '#XX#
        Dim NumMarche As Integer '#NUMMARCHE#
        Dim Lg_Fin As ObjectId
        ''' <summary>
        ''' Point3d fields start at the origin and ObjectId fields at ObjectId.Null, so an unset
        ''' corner cannot be told apart from a real point at (0,0,0).
        ''' </summary>
        Dim Pt_BG As Point3d
        Dim Pt_HG As Point3d
        Dim Pt_BD As Point3d
        Dim Pt_HD As Point3d
        Dim OffSet_Der_Lg_Jeu_Haut As Line
    End Structure
    ''' <summary>
    ''' The same copy rule as LgFl applies; the Arc, Polyline and Line fields stay shared between
    ''' copies.
    ''' </summary>
    Public Structure ArcFl
        'Elément arc de foulement.
        Dim NumOrdre As Integer '#ORDRE#
        Dim Ent As Arc '#COURBE#
        Dim TypeEl As String '#TYPEEL#   
        Dim PointDebut As Point3d '#PASSE#
        Dim PointFin As Point3d
        Dim PointCentre As Point3d
        Dim Longueur As Double '#LONGUEUR#
        Dim DerniereMarche As ObjectId
        Dim X As Double '#XX#
        Dim NumMarche As Integer '#NUMMARCHE#
        Dim Pt_DepBase As Point3d
        Dim Pt_DepMil As Point3d
        Dim OffSet11 As Arc
        Dim offset10 As Arc
        Dim Offset01 As Arc
        Dim OffSet00 As Arc
        Dim offset11_Lg As Double
        Dim offset10_Lg As Double
        Dim offset01_Lg As Double
        Dim offset00_Lg As Double
        Dim offset11_Pt_HD As Point3d
        Dim offset10_Pt_HD As Point3d
        Dim offset01_Pt_HD As Point3d
        Dim offset00_Pt_HD As Point3d
        Dim offset11_Pt_BD As Point3d
        Dim offset10_Pt_BD As Point3d
        Dim offset01_Pt_BD As Point3d
        Dim offset00_Pt_BD As Point3d
        Dim offset10_LG_DR_Dep As Line
        Dim offset10_LG_GC_Dep As Line
        Dim offset00_LG_DR_Dep As Line
        Dim offset00_LG_GC_Dep As Line
        Dim Lg_Fin As ObjectId
        Dim Pt_BG As Point3d
        Dim Pt_HG As Point3d
        Dim Pt_BD As Point3d
        Dim Pt_HD As Point3d
        Dim Pt_Amorce_10_BG As Point3d 'Amorce bas gauche de l'arc de foulement du limon central principale.
        Dim Pt_Amorce_10_HG As Point3d 'Amorce haut gauche de l'arc de foulement du limon central principale.
        Dim Pt_Amorce_10_BD As Point3d ' Amorce bas droit de l'arc de foulement du limon central principale.
        Dim Pt_Amorce_10_HD As Point3d ' Amorce haut droit de l'arc de foulement du limon central principale.
        Dim PL_10 As Polyline
        Dim Pt_Amorce_00_BG As Point3d
        Dim Pt_Amorce_00_HG As Point3d
        Dim Pt_Amorce_00_BD As Point3d
        Dim Pt_Amorce_00_HD As Point3d
        Dim Pl_00 As Polyline
        Dim Pt_Tole_Haut_Fin As Point3d
        Dim Pt_Tole_Bas_Fin As Point3d
        Dim ToleSup As Polyline
        Dim ToleInf As Polyline
        Dim Rayon_VD As Double
        Dim Gab_RoulageExt As Polyline
        Dim Gab_RoulageInt As Polyline
        Dim Pt_Ins_Gab_00 As Point3d
        Dim Pt_Ins_Gab_10 As Point3d
        Dim Raid_Pt_Insert_NB As Point3d
        Dim Raid_PL As Polyline
        Dim Raid_NB As Integer
        Dim Hatch_Elev As ObjectId
        Dim Hatch_VD As ObjectId
    End Structure
End Class
