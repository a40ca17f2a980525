' Fillets two intersecting lines with an arc of a chosen radius, either as a command that edits
' the drawing or as a function that hands the arc back to its caller. Both paths turn each line so
' it starts at the intersection, take the tangent points and arc centre from the half angle
' between the lines, and move each line's start to its tangent point. isLeft picks which tangent
' point the counterclockwise arc starts from.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices

Public Class Ces_Fillet
    <Autodesk.AutoCAD.Runtime.CommandMethodAttribute("FilletLines", "FLT", Autodesk.AutoCAD.Runtime.CommandFlags.UsePickSet Or Autodesk.AutoCAD.Runtime.CommandFlags.Redraw)> _
    Public Shared Sub FilletLines()
        Dim db As Autodesk.AutoCAD.DatabaseServices.Database = HostApplicationServices.WorkingDatabase
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim ed As Autodesk.AutoCAD.EditorInput.Editor = doc.Editor
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = db.TransactionManager.StartTransaction()
        ' Each Exit Sub below leaves the Using block without Commit, so disposing the transaction
        ' discards the write-opens and the drawing is unchanged; the same holds after the Catch
        ' reports an AutoCAD runtime exception.
        Using acTrans
            Try
                Dim valeurRayon As Double
                Dim pdo As New Autodesk.AutoCAD.EditorInput.PromptDoubleOptions( _
                    ControlChars.Lf + "Enter the fillet radius: ")
                pdo.AllowZero = False
                pdo.AllowNegative = False
                pdo.AllowNone = False

                Dim pdr As PromptDoubleResult
                pdr = ed.GetDouble(pdo)
                If pdr.Status <> PromptStatus.OK Then
                    Exit Sub
                End If

                valeurRayon = pdr.Value

                Dim peo As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions( _
                  ControlChars.Lf + "Select first line:")
                Dim per As Autodesk.AutoCAD.EditorInput.PromptEntityResult
                per = ed.GetEntity(peo)
                If per.Status <> PromptStatus.OK Then
                    Exit Sub
                End If

                Dim id1 As ObjectId = per.ObjectId

                peo.Message = ControlChars.Lf + "Select second line:"
                per = ed.GetEntity(peo)
                If per.Status <> PromptStatus.OK Then
                    Exit Sub
                End If
                Dim id2 As ObjectId = per.ObjectId

                Dim e1 As Entity
                Dim e2 As Entity
                e1 = TryCast(acTrans.GetObject(id1, OpenMode.ForWrite), Entity)
                e2 = TryCast(acTrans.GetObject(id2, OpenMode.ForWrite), Entity)


                Dim L1 As Line
                Dim L2 As Line
                L1 = TryCast(e1, Line)
                L2 = TryCast(e2, Line)
                If L1 Is Nothing Or L2 Is Nothing Then
                    Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog("Selected objects are not lines")
                    Exit Sub
                End If

                Dim pc As New Point3dCollection()
                Dim ptrZero As System.IntPtr
                ' OnBothOperands keeps only points that lie on both segments. Parallel lines,
                ' collinear lines and segments that do not reach each other all give a count other
                ' than 1.
                L1.IntersectWith(L2, Intersect.OnBothOperands, pc, ptrZero, ptrZero)

                If pc.Count <> 1 Then
                    Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog("Lines are colinear or does not intersects")
                    Exit Sub
                End If

                Dim InterPt As Point3d = pc(0)

                ' Unless the intersection already equals the start point exactly, the line is
                ' redefined to run from the intersection to its former start point, so distances
                ' below are measured from the corner. Example: (10,0)-(0,0) crossing at (0,0)
                ' becomes (0,0)-(10,0).
                If Not L1.StartPoint.Equals(InterPt) Then
                    L1.EndPoint = L1.StartPoint
                    L1.StartPoint = InterPt
                End If
                ' T1pt and T2pt lie one radius from the corner on each line, so each reoriented
                ' line has to be at least that long.
                Dim T1pt As Point3d = L1.GetPointAtDist(valeurRayon)

                If Not L2.StartPoint.Equals(InterPt) Then
                    L2.EndPoint = L2.StartPoint
                    L2.StartPoint = InterPt
                End If
                Dim T2pt As Point3d = L2.GetPointAtDist(valeurRayon)

                Dim btr As BlockTableRecord = CType(acTrans.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)


                ' Being equidistant from the corner, T1pt and T2pt have their midpoint on the
                ' bisector, so angleStart points from the corner towards the arc centre.
                Dim CenterPt As New Point3d((T1pt.X + T2pt.X) / 2, (T1pt.Y + T2pt.Y) / 2, (T1pt.Z + T2pt.Z) / 2)

                Dim angle As Double = Ces_Trigonométrique.AngleFromX(InterPt, T1pt)
                Dim ang As Double = Ces_Trigonométrique.AngleFromX(InterPt, T2pt)

                Dim angleStart As Double = Ces_Trigonométrique.AngleFromX(InterPt, CenterPt)
                ' When the difference between the two directions exceeds pi, half of it is pi
                ' minus the true half angle, which has the same sine, so H and A are unaffected.
                Dim centre As Double = Math.Abs(ang - angle)
                Dim centre_div2 As Double = (centre / 2)
                ' H is the corner-to-centre distance and A the tangent length. Example:
                ' perpendicular lines with radius 10 give a half angle of 45 degrees, H = 10 /
                ' 0.7071 = 14.142 and A = sqrt(200 - 100) = 10.
                Dim H As Double = valeurRayon / Math.Sin(centre_div2)
                Dim A As Double = Math.Sqrt(H ^ 2 - valeurRayon ^ 2)
                Dim Centrepoint As Point3d = Ces_Trigonométrique.PolarPoint(InterPt, angleStart, H)
                Dim T1 As Point3d = Ces_Trigonométrique.PolarPoint(InterPt, angle, A)
                Dim T2 As Point3d = Ces_Trigonométrique.PolarPoint(InterPt, ang, A)

                Dim Farc As New Arc
                ' An Arc sweeps counterclockwise from its start angle to its end angle, so the
                ' start must be the tangent point that comes first that way. Example: T2pt (0,10),
                ' corner (0,0) and T1pt (10,0) test as left, the centre is (10,10), and the arc
                ' runs from pi at T2 to 3*pi/2 at T1, the quarter facing the corner.
                If isLeft(T2pt, InterPt, T1pt) = True Then
                    Farc = New Arc(Centrepoint, valeurRayon, Ces_Trigonométrique.AngleFromX(Centrepoint, T2), Ces_Trigonométrique.AngleFromX(Centrepoint, T1))
                Else
                    Farc = New Arc(Centrepoint, valeurRayon, Ces_Trigonométrique.AngleFromX(Centrepoint, T1), Ces_Trigonométrique.AngleFromX(Centrepoint, T2))
                End If
                ' Moving each start to its tangent point trims off the piece between the corner
                ' and the arc.
                L1.StartPoint = T1
                L2.StartPoint = T2
                btr.AppendEntity(Farc)
                acTrans.AddNewlyCreatedDBObject(Farc, True)

                acTrans.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog(ex.Message)
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Runs the same construction on lines supplied by the caller, which are modified in place. The
    ''' arc is returned without being added to a database, and database-resident lines must already
    ''' be open for write. After an alert, it returns Nothing when the lines do not meet in exactly
    ''' one point or an AutoCAD runtime exception occurs.
    ''' </summary>
    Public Shared Function Ces_GetFillet(ByRef Lg1 As Line, ByRef lg2 As Line, ByVal R As Double) As Arc
        Try

            Dim valeurRayon As Double = R

            Dim L1 As Line
            Dim L2 As Line
            L1 = Lg1
            L2 = lg2


            Dim pc As New Point3dCollection()
            Dim ptrZero As System.IntPtr
            L1.IntersectWith(L2, Intersect.OnBothOperands, pc, ptrZero, ptrZero)

            If pc.Count <> 1 Then
                Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog("Lines are colinear or does not intersects")
                Return Nothing
            End If

            Dim InterPt As Point3d = pc(0)

            If Not L1.StartPoint.Equals(InterPt) Then
                L1.EndPoint = L1.StartPoint
                L1.StartPoint = InterPt
            End If
            Dim T1pt As Point3d = L1.GetPointAtDist(valeurRayon)

            If Not L2.StartPoint.Equals(InterPt) Then
                L2.EndPoint = L2.StartPoint
                L2.StartPoint = InterPt
            End If
            Dim T2pt As Point3d = L2.GetPointAtDist(valeurRayon)

            Dim CenterPt As New Point3d((T1pt.X + T2pt.X) / 2, (T1pt.Y + T2pt.Y) / 2, (T1pt.Z + T2pt.Z) / 2)

            Dim angle As Double = Ces_Trigonométrique.AngleFromX(InterPt, T1pt)
            Dim ang As Double = Ces_Trigonométrique.AngleFromX(InterPt, T2pt)

            Dim angleStart As Double = Ces_Trigonométrique.AngleFromX(InterPt, CenterPt)
            Dim centre As Double = Math.Abs(ang - angle)
            Dim centre_div2 As Double = (centre / 2)
            Dim H As Double = valeurRayon / Math.Sin(centre_div2)
            Dim A As Double = Math.Sqrt(H ^ 2 - valeurRayon ^ 2)
            Dim Centrepoint As Point3d = Ces_Trigonométrique.PolarPoint(InterPt, angleStart, H)
            Dim T1 As Point3d = Ces_Trigonométrique.PolarPoint(InterPt, angle, A)
            Dim T2 As Point3d = Ces_Trigonométrique.PolarPoint(InterPt, ang, A)

            Dim Farc As New Arc
            If isLeft(T2pt, InterPt, T1pt) = True Then
                Farc = New Arc(Centrepoint, valeurRayon, Ces_Trigonométrique.AngleFromX(Centrepoint, T2), Ces_Trigonométrique.AngleFromX(Centrepoint, T1))
            Else
                Farc = New Arc(Centrepoint, valeurRayon, Ces_Trigonométrique.AngleFromX(Centrepoint, T1), Ces_Trigonométrique.AngleFromX(Centrepoint, T2))
            End If
            L1.StartPoint = T1
            L2.StartPoint = T2
            Return Farc

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog(ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns True when apt lies strictly left of the directed line from spt to ept, by the sign
    ''' of the 2D cross product over X and Y; collinear points give False. Example: spt (0,10), ept
    ''' (0,0) and apt (10,0) give 100.
    ''' </summary>
    Public Shared Function isLeft(ByVal spt As Point3d, ByVal ept As Point3d, ByVal apt As Point3d) As Boolean
        Dim resultat As Boolean = False
        Dim Side As Double = (ept.X - spt.X) * (apt.Y - spt.Y) - (apt.X - spt.X) * (ept.Y - spt.Y)

        If Side > 0 Then
            resultat = True
        Else
            resultat = False
        End If
        Return resultat
    End Function


End Class
