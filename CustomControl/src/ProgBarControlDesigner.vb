' Paints a dashed gray outline of a MyProgBar on the design surface when ShowDesignBorder is on.
' The outline is a plain rectangle or the control's own shape path, depending on CornersApply and
' Shape.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Design


Namespace CustomControl

    Public Class ProgBarControlDesigner
        Inherits System.Windows.Forms.Design.ControlDesigner



        Private _MyProgBar As MyProgBar = Nothing
        ''' <summary>
        ''' Keeps the designed component typed as MyProgBar for painting; DirectCast throws if this
        ''' designer is attached to any other component type.
        ''' </summary>
        Public Overrides Sub Initialize(ByVal component As System.ComponentModel.IComponent)
            MyBase.Initialize(component)
            _MyProgBar = DirectCast(component, MyProgBar)
        End Sub


        Protected Overrides Sub OnPaintAdornments(ByVal e As System.Windows.Forms.PaintEventArgs)

            ' draw a designtime border       
            If _MyProgBar.ShowDesignBorder Then
                Dim g As Graphics = e.Graphics
                Dim pen As Pen = New Pen(Color.Gray, 1)
                ' Width - 1 and Height - 1 are used because DrawRectangle covers one extra pixel
                ' on the right and bottom; a 100 x 20 bar gets an outline from (0,0) to (99,19).
                Dim rec As Rectangle = New Rectangle(0, 0, _MyProgBar.Width - 1, _MyProgBar.Height - 1)
                pen.DashStyle = DashStyle.Dash
                ' When the corner setting applies only to the bar, the outline is the control
                ' rectangle; otherwise it follows the path the control builds for its shape.
                If _MyProgBar.CornersApply = MyProgBar.eCornersApply.Bar Then
                    g.DrawRectangle(pen, rec)
                Else
                    Dim progPath As MyProgBar.ProgBarPath = _MyProgBar.GetPath(False, 2)
                    With progPath
                        If _MyProgBar.Shape = MyProgBar.eShape.Text Then
                            If _MyProgBar.ShapeTextRotate <> MyProgBar.eRotate.rNone Then
                                ' For rotated text, the path itself is rotated by the angle for
                                ' ShapeTextRotate, then drawn under the Graphics transform from
                                ' TextMatrix. ResetTransform afterwards keeps later adornment
                                ' drawing unrotated.
                                Dim rot As System.Drawing.Drawing2D.Matrix = New Matrix
                                rot.Rotate(_MyProgBar.GetRotateAngle(_MyProgBar.ShapeTextRotate))
                                .Path.Transform(rot)
                                rot.Dispose()
                            End If
                            g.Transform = _MyProgBar.TextMatrix(progPath) 'Rotate the text if necessary
                            g.DrawPath(pen, .Path)
                            g.ResetTransform()
                        Else
                            e.Graphics.DrawPath(pen, .Path)
                        End If
                    End With
                    ' The path and pen are created on every paint and disposed here, so repeated
                    ' repaints in the designer do not pile up GDI+ objects.
                    progPath.Path.Dispose()
                End If
                pen.Dispose()
            End If
        End Sub

    End Class

End Namespace
