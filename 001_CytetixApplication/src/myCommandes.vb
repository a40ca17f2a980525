Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices

Public Class myCommandes
    ''' <summary>
    ''' Callable from AutoLISP; its arguments arrive in Rb and the returned buffer becomes the value
    ''' of the LISP call.
    ''' </summary>
    <LispFunction("CalculLimonCentral")> _
    Public Shared Function CalculLimonCentral(ByVal Rb As ResultBuffer) As ResultBuffer
        Dim Limon As New LimonCentral(Rb)
        Return Limon.RetourRB
    End Function

    <CommandMethod("TA")> _
    Public Sub TextAlignment()
        'Write text using different justifications
        'in AutoCAD.
        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            'Open the Block table for read
            Dim acBlkTbl As BlockTable = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)
            'Open the Block table record Model space for write
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim sJustifications() As String = {"Left", "Center", "Right"}
            ' The horizontal modes match the strings above by position.
            Dim acHorizontalModes() As TextHorizontalMode = {TextHorizontalMode.TextLeft, TextHorizontalMode.TextCenter, TextHorizontalMode.TextRight}
            ' Each text starts 3 units above the previous one: y = 3, 6 and 9.
            Dim ptStart As New Point3d(3, 3, 0)
            Dim ptAlign As Point3d = ptStart
            Dim iIndex As Integer = 0
            For Each sTempStr As String In sJustifications
                Dim acDBText As New DBText()
                acDBText.SetDatabaseDefaults()
                acDBText.Position = ptStart
                acDBText.Height = 0.5
                acDBText.TextString = sTempStr
                acDBText.HorizontalMode = acHorizontalModes(iIndex)
                ' Left text is placed by Position; the other horizontal modes are placed by
                ' AlignmentPoint, so it must be set for them.
                If acDBText.HorizontalMode <> TextHorizontalMode.TextLeft Then
                    acDBText.AlignmentPoint = ptAlign
                End If
                'Generally Autodesk suggest use of "TextHorizontalMode.TextCenter" instead of "TextHorizontalMode.TextMid"
                acBlkTblRec.AppendEntity(acDBText)
                acTrans.AddNewlyCreatedDBObject(acDBText, True)
                'Show our reference location point
                Dim acDBPoint As New DBPoint(ptAlign)
                acDBPoint.SetDatabaseDefaults()
                ' Colour index 1 is red.
                acDBPoint.ColorIndex = 1
                acBlkTblRec.AppendEntity(acDBPoint)
                acTrans.AddNewlyCreatedDBObject(acDBPoint, True)
                'Draw our next justified text starting point
                ptStart = New Point3d(ptStart.X, ptStart.Y + 3, 0)
                ptAlign = ptStart
                iIndex += 1
            Next
            'Make our node visible in AutoCAD
            Autodesk.AutoCAD.ApplicationServices.Application.SetSystemVariable("PDMODE", 2)
            ' Without the commit the new texts and points are discarded; the PDMODE change applies
            ' to the whole drawing.
            acTrans.Commit()
        End Using
    End Sub
End Class
