Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Une marche vue en coupe : la marche de la vue de dessus, son dépassé le long de la ligne de
''' foulée et sa section (rectangle de Hauteur_Marche d'épaisseur, hors base de données).
''' </summary>
Public Class Ces_MarcheVueCoupe

    Public Enum Monter
        Montée_Droit
        Montée_Gauche
    End Enum

    Public _Numero As Integer
    Public _Nb_Tot_Mch As Integer
    Public _Giron As Double
    Public _Dépassé As Double
    Public _Ordre As LimonCentral.Ordre
    Public _Monter As Monter
    Public _lg_Foul As Polyline 'Ligne de foulée
    Public _lg_FoulVC As Line 'Ligne de foulée vue en coupe (ligne sous les marches)
    Public _Marche1 As Curve 'Marche de la vue de dessus
    Public _MarcheVueCoupe As Polyline

    Public Sub New(ByVal Numero As Integer, ByVal Hauteur_Marche As Double, ByVal Giron As Double,
                   ByVal Lg_SousMarches As Line, ByVal LgFoul As Polyline, ByVal Dist_Des_Mar As Double,
                   ByVal Marche As Curve, ByVal Ordre As LimonCentral.Ordre, ByVal NbMarche As Integer)
        Me._Numero = Numero
        Me._Giron = Giron
        Me._lg_Foul = LgFoul
        Me._lg_FoulVC = Lg_SousMarches
        Me._Marche1 = Marche
        Me._Ordre = Ordre
        Me._Nb_Tot_Mch = NbMarche
        If Lg_SousMarches.EndPoint.X >= Lg_SousMarches.StartPoint.X Then
            Me._Monter = Monter.Montée_Droit
        Else
            Me._Monter = Monter.Montée_Gauche
        End If

        'Profondeur de la marche le long de la ligne de foulée, entre ses deux intersections
        Dim ColPts As New Point3dCollection
        LgFoul.IntersectWith(Marche, Intersect.ExtendThis, ColPts, IntPtr.Zero, IntPtr.Zero)
        Dim DstMin As Double = Double.MaxValue
        Dim DstMax As Double = Double.MinValue
        For Each Pt As Point3d In ColPts
            Dim Dst As Double = DistSurFoulée(LgFoul, Pt)
            If Dst < DstMin Then DstMin = Dst
            If Dst > DstMax Then DstMax = Dst
        Next
        If ColPts.Count > 1 Then Me._Dépassé = (DstMax - DstMin) - Giron

        'Section de la marche : le dessus à la hauteur de la marche Numero, du nez (dépassé compris) au dos
        Dim Sens As Double = If(Me._Monter = Monter.Montée_Droit, 1.0, -1.0)
        Dim Base As Point3d = Lg_SousMarches.StartPoint
        Dim Y_Haut As Double = Base.Y + Dist_Des_Mar * (Numero + 1)
        Dim X_Nez As Double = Base.X + Sens * (Numero * Giron - Me._Dépassé)
        Dim X_Dos As Double = Base.X + Sens * ((Numero + 1) * Giron)
        Me._MarcheVueCoupe = New Polyline
        With Me._MarcheVueCoupe
            .AddVertexAt(.NumberOfVertices, New Point2d(X_Nez, Y_Haut), 0, 0, 0)
            .AddVertexAt(.NumberOfVertices, New Point2d(X_Dos, Y_Haut), 0, 0, 0)
            .AddVertexAt(.NumberOfVertices, New Point2d(X_Dos, Y_Haut - Hauteur_Marche), 0, 0, 0)
            .AddVertexAt(.NumberOfVertices, New Point2d(X_Nez, Y_Haut - Hauteur_Marche), 0, 0, 0)
            .Closed = True
        End With
    End Sub

    ''' <summary>
    ''' Distance le long de la ligne de foulée, négative avant son début et au-delà de sa longueur
    ''' après sa fin, pour une intersection trouvée sur son prolongement.
    ''' </summary>
    Private Function DistSurFoulée(ByVal LgFoul As Polyline, ByVal Pt As Point3d) As Double
        Dim PtSur As Point3d = LgFoul.GetClosestPointTo(Pt, False)
        If PtSur.DistanceTo(Pt) < Ces_Geometrie.Ces_Tolérence.EqualPoint Then Return LgFoul.GetDistAtPoint(PtSur)
        If Pt.DistanceTo(LgFoul.StartPoint) < Pt.DistanceTo(LgFoul.EndPoint) Then Return -Pt.DistanceTo(LgFoul.StartPoint)
        Return LgFoul.Length + Pt.DistanceTo(LgFoul.EndPoint)
    End Function

    Public ReadOnly Property Dépassé As Double
        Get
            Return Me._Dépassé
        End Get
    End Property

    Public ReadOnly Property Position As LimonCentral.Ordre
        Get
            Return Me._Ordre
        End Get
    End Property

    Public ReadOnly Property MarcheVueCoupe As Polyline
        Get
            Return Me._MarcheVueCoupe
        End Get
    End Property

End Class
