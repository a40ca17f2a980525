Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports System

''' <summary>
''' Previews a set of curves that follows the cursor; the curves are only drawn, never added to the
''' drawing.
''' </summary>
Public Class Ces_DrawJig_Insertion
    Inherits DrawJig

    Private BasePT As Point3d
    Private MyPr As PromptPointResult
    Private _Col As DBObjectCollection

    Public Sub New(ByVal Col As DBObjectCollection)
        _Col = Col
    End Sub

    ''' <summary>
    ''' On OK the result's Value is the chosen insertion point.
    ''' </summary>
    Public Function StartJig() As PromptPointResult
        Dim ed As Editor = DocumentManager.MdiActiveDocument.Editor

        ' Perform our jig
        MyPr = ed.Drag(Me)

        ' Exit gracefully if OK or cancelled, else drag again
        Do
            Select Case MyPr.Status
                Case PromptStatus.OK
                    Return MyPr

                Case PromptStatus.Cancel
                    Return MyPr

                Case Else
                    MyPr = ed.Drag(Me)
            End Select
        Loop While MyPr.Status <> PromptStatus.Cancel

        Return MyPr
    End Function


    ' Provide our declaration
    Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
        ' Acquire our point
        MyPr = prompts.AcquirePoint("Point d'insertion : ")

        ' If the point has not changed, return "no change"
        If MyPr.Value.IsEqualTo(BasePT) Then
            ' Returning NoChange while the cursor stays still avoids a needless redraw.
            Return SamplerStatus.NoChange
        Else
            ' Otherwise save it, and ask for a redraw
            BasePT = MyPr.Value
            Return SamplerStatus.OK
        End If

    End Function

    ' Provide our definition
    Protected Overrides Function WorldDraw(ByVal draw As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean

        '' Create our origin matrix to align the shape
        draw.Geometry.PushModelTransform( _
          Matrix3d.Displacement(BasePT.GetAsVector))


        ' The curves are shifted by the cursor's offset from the origin, so their origin lands on
        ' the cursor point. Every item must be a Curve or the loop's cast fails, and the pushed
        ' transform must be popped afterwards.
        Dim LgFl As Curve
        For Each LgFl In _Col
            If Not LgFl Is Nothing Then
                draw.Geometry.Draw(LgFl)
            End If
        Next



        ' Return a success
        draw.Geometry.PopModelTransform()

    
        Return True

    End Function

End Class
