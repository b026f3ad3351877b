' Plain stand-in for the O2S PDFRender4NET renderer: no page content is drawn. RenderPage draws each
' widget that is not hidden (its background, its border and its value, an X for a checked box).
Imports System.Drawing
Imports O2S.Components.PDFView4NET.Forms

Namespace O2S.Components.PDFRender4NET

    Public Class PDFSize
        Public Property Width As Single
        Public Property Height As Single
    End Class

    Public Class PDFFile
        Implements IDisposable

        Private document As PDFView4NET.PDFDocument

        ''' <summary>Throws for a missing file or an empty path.</summary>
        Public Shared Function Open(path As String) As PDFFile
            Dim file As New PDFFile()
            file.document = New PDFView4NET.PDFDocument()
            file.document.Load(path)
            Return file
        End Function

        Public Property SerialNumber As String

        Public ReadOnly Property PageCount As Integer
            Get
                Return document.Pages.Count
            End Get
        End Property

        ''' <summary>The page size in points.</summary>
        Public Function GetPageSize(pageIndex As Integer) As PDFSize
            Dim page As PDFView4NET.PDFPage = document.Pages(pageIndex)
            Return New PDFSize With {.Width = CSng(page.Width), .Height = CSng(page.Height)}
        End Function

        ''' <summary>Draws the page's widgets in points, with the page's top left corner at (x, y).</summary>
        Public Sub RenderPage(pageIndex As Integer, g As System.Drawing.Graphics, x As Single, y As Single, content As PDFView4NET.Printing.PDFPrintContent)
            Dim pageHeight As Single = GetPageSize(pageIndex).Height
            g.PageUnit = GraphicsUnit.Point
            Using font As New Font("Courier New", 9, FontStyle.Bold, GraphicsUnit.Point)
                For Each field As PDFField In document.Pages(pageIndex).Fields
                    For Each widget As PDFFieldWidget In field.Widgets
                        If widget.PageIndex <> pageIndex OrElse widget.VisibilityStatus = PDFFieldWidgetVisibilityStatus.Hidden Then Continue For
                        Dim box As New RectangleF(x + widget.Rect.X, y + pageHeight - widget.Rect.Bottom, widget.Rect.Width, widget.Rect.Height)
                        If widget.BackColor IsNot Nothing Then
                            Using brush As New SolidBrush(widget.BackColor.Color)
                                g.FillRectangle(brush, box)
                            End Using
                        End If
                        If widget.BorderColor IsNot Nothing AndAlso widget.BorderWidth > 0 Then
                            Using pen As New Pen(widget.BorderColor.Color, CSng(widget.BorderWidth))
                                g.DrawRectangle(pen, box.X, box.Y, box.Width, box.Height)
                            End Using
                        End If
                        Dim text As String = If(TypeOf field Is PDFCheckBoxField, If(CType(field, PDFCheckBoxField).Checked, "X", ""), CStr(field.Value))
                        g.DrawString(text, font, Brushes.Black, box)
                    Next
                Next
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            document = Nothing
        End Sub
    End Class

End Namespace
