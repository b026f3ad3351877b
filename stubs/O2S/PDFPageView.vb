' Plain stand-in for the O2S PDFView4NET viewer: no page content is drawn. It shows the current page as a
' white sheet scaled by Zoom and each shown widget of that page as a Windows Forms control that the user
' can type into or click, raising FieldBeginEdit, FieldValidate, FieldEndEdit and FieldClick. A check box
' raises FieldBeginEdit alone before it turns: the control reports the new state from that event.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports O2S.Components.PDFView4NET.Forms

Namespace O2S.Components.PDFView4NET

    Public Class PDFPageView
        Inherits UserControl

        Private viewDocument As PDFDocument
        Private currentPage As Integer
        Private zoomPercent As Single = 100
        Private updating As Boolean
        Private ReadOnly sheet As New Panel() With {.BackColor = Color.White, .Location = New Point(10, 10)}
        Private ReadOnly widgetControls As New Dictionary(Of PDFFieldWidget, Control)

        Public Event FieldBeginEdit As EventHandler(Of FieldEditEventArgs)
        Public Event FieldEndEdit As EventHandler(Of FieldEditEventArgs)
        Public Event FieldValidate As EventHandler(Of FieldValidateEventArgs)
        Public Event FieldClick As EventHandler(Of FieldClickEventArgs)

        Public Sub New()
            Controls.Add(sheet)
        End Sub

        ''' <summary>The sheet and the widgets are laid out by Zoom, not by the host's font scaling.</summary>
        Protected Overrides ReadOnly Property ScaleChildren As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' This setting and the ones after it, other than FormFieldHighlightColor, are only stored
        ''' in this stub and change nothing it shows; PDFView4NET applies them when it draws pages
        ''' and handles input.
        ''' </summary>
        Public Property DefaultEllipseAnnotationBorderWidth As Double
        Public Property DefaultInkAnnotationWidth As Double
        Public Property DefaultRectangleAnnotationBorderWidth As Double
        Public Property DownscaleLargeImages As Boolean
        Public Property EnableRepeatedKeys As Boolean
        Public Property FormFieldHighlightColor As Color
        Public Property PageDisplayLayout As PDFPageDisplayLayout
        Public Property RenderingProgressColor As Color
        Public Property RenderingProgressDisplay As PDFRenderingProgressDisplayMode
        Public Property RequiredFormFieldHighlightColor As Color
        Public Property ScrollPosition As Point
        Public Property SubstituteFonts As Object
        Public Property WorkMode As UserInteractiveWorkMode

        Public Property Document As PDFDocument
            Get
                Return viewDocument
            End Get
            Set(value As PDFDocument)
                If viewDocument IsNot Nothing Then
                    RemoveHandler viewDocument.Changed, AddressOf DocumentChanged
                    RemoveHandler viewDocument.Loaded, AddressOf DocumentLoaded
                End If
                viewDocument = value
                If viewDocument IsNot Nothing Then
                    AddHandler viewDocument.Changed, AddressOf DocumentChanged
                    AddHandler viewDocument.Loaded, AddressOf DocumentLoaded
                End If
                DocumentLoaded(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The current page, from 0.</summary>
        Public Property PageNumber As Integer
            Get
                Return currentPage
            End Get
            Set(value As Integer)
                currentPage = value
                ShowPage()
            End Set
        End Property

        ''' <summary>The zoom in percent.</summary>
        Public Property Zoom As Single
            Get
                Return zoomPercent
            End Get
            Set(value As Single)
                zoomPercent = value
                ShowPage()
            End Set
        End Property

        Private zoomModeValue As PDFZoomMode

        ''' <summary>Sets Zoom from the control's size and the current page's size.</summary>
        Public Property ZoomMode As PDFZoomMode
            Get
                Return zoomModeValue
            End Get
            Set(value As PDFZoomMode)
                zoomModeValue = value
                If viewDocument Is Nothing OrElse viewDocument.Pages.Count = 0 Then Exit Property
                Dim page As PDFPage = viewDocument.Pages(currentPage)
                Dim byWidth As Double = (ClientSize.Width - 20) * 100 / page.Width
                Dim byHeight As Double = (ClientSize.Height - 20) * 100 / page.Height
                Zoom = CSng(If(value = PDFZoomMode.FitWidth, byWidth, Math.Min(byWidth, byHeight)))
            End Set
        End Property

        Public Sub GoToNextPage()
            If viewDocument IsNot Nothing AndAlso currentPage < viewDocument.Pages.Count - 1 Then PageNumber = currentPage + 1
        End Sub

        Public Sub GoToPrevPage()
            If currentPage > 0 Then PageNumber = currentPage - 1
        End Sub

        Public Sub GoToFirstPage()
            PageNumber = 0
        End Sub

        Public Sub GoToLastPage()
            If viewDocument IsNot Nothing Then PageNumber = Math.Max(0, viewDocument.Pages.Count - 1)
        End Sub

        Public Sub BeginContentUpdate()
            updating = True
        End Sub

        Public Sub EndContentUpdate()
            updating = False
            ShowPage()
        End Sub

        ''' <summary>Shows the widget's page and focuses its control.</summary>
        Public Sub ActivateFieldWidget(widget As PDFFieldWidget)
            If widget.PageIndex <> currentPage Then PageNumber = widget.PageIndex
            Dim control As Control = Nothing
            If widgetControls.TryGetValue(widget, control) Then control.Focus()
        End Sub

        Private Sub DocumentLoaded(sender As Object, e As EventArgs)
            currentPage = 0
            ShowPage()
        End Sub

        Private Sub DocumentChanged(sender As Object, e As EventArgs)
            If updating Then Exit Sub
            For Each pair As KeyValuePair(Of PDFFieldWidget, Control) In widgetControls
                ShowWidget(pair.Key, pair.Value)
            Next
        End Sub

        ''' <summary>Lays out the sheet of the current page with a control for each of its widgets.</summary>
        Private Sub ShowPage()
            If updating Then Exit Sub
            sheet.SuspendLayout()
            ' The old boxes go without ending an edit: their fields may belong to a document no longer shown.
            Dim oldControls As New List(Of Control)(widgetControls.Values)
            widgetControls.Clear()
            For Each control As Control In oldControls
                control.Dispose()
            Next
            Dim shown As Boolean = viewDocument IsNot Nothing AndAlso viewDocument.Pages IsNot Nothing AndAlso viewDocument.Pages.Count > 0
            sheet.Visible = shown
            If shown Then
                Dim page As PDFPage = viewDocument.Pages(currentPage)
                Dim scale As Double = zoomPercent / 100
                sheet.Size = New Size(CInt(page.Width * scale), CInt(page.Height * scale))
                For Each field As PDFField In page.Fields
                    For Each widget As PDFFieldWidget In field.Widgets
                        If widget.PageIndex <> currentPage Then Continue For
                        Dim control As Control = NewWidgetControl(field, widget)
                        control.Name = field.Name
                        control.Bounds = New Rectangle(CInt(widget.Rect.X * scale), CInt((page.Height - widget.Rect.Bottom) * scale),
                                                       CInt(widget.Rect.Width * scale), CInt(widget.Rect.Height * scale))
                        widgetControls(widget) = control
                        ShowWidget(widget, control)
                        sheet.Controls.Add(control)
                    Next
                Next
            End If
            sheet.ResumeLayout()
        End Sub

        Private Function NewWidgetControl(field As PDFField, widget As PDFFieldWidget) As Control
            Select Case field.Type
                Case PDFFieldType.CheckBox
                    Dim box As New CheckBox() With {.AutoCheck = False}
                    AddHandler box.Click, Sub()
                                              RaiseEvent FieldBeginEdit(Me, New FieldEditEventArgs(field, widget))
                                              CType(field, PDFCheckBoxField).Checked = Not CType(field, PDFCheckBoxField).Checked
                                          End Sub
                    Return box
                Case PDFFieldType.PushButton
                    Dim button As New Button() With {.Text = field.Name}
                    AddHandler button.Click, Sub()
                                                 RaiseEvent FieldBeginEdit(Me, New FieldEditEventArgs(field, widget))
                                                 RaiseEvent FieldClick(Me, New FieldClickEventArgs(field, widget))
                                             End Sub
                    Return button
                Case Else
                    Dim edit As Control = If(field.Type = PDFFieldType.ComboBox, New ComboBox(), CType(New TextBox() With {.BorderStyle = BorderStyle.FixedSingle}, Control))
                    AddHandler edit.Enter, Sub() RaiseEvent FieldBeginEdit(Me, New FieldEditEventArgs(field, widget))
                    AddHandler edit.Leave, Sub()
                                               If Not widgetControls.ContainsValue(edit) Then Exit Sub
                                               RaiseEvent FieldValidate(Me, New FieldValidateEventArgs(field, widget))
                                               field.Value = edit.Text
                                               RaiseEvent FieldEndEdit(Me, New FieldEditEventArgs(field, widget))
                                           End Sub
                    Return edit
            End Select
        End Function

        ''' <summary>Brings a widget's control in line with the field's value and the widget's look.</summary>
        Private Sub ShowWidget(widget As PDFFieldWidget, control As Control)
            Dim field As PDFField = widget.Field
            control.Visible = widget.IsShown
            control.BackColor = If(widget.BackColor Is Nothing OrElse widget.BackColor.Color.A = 0, FormFieldHighlightColor, widget.BackColor.Color)
            If TypeOf control Is CheckBox Then
                CType(control, CheckBox).Checked = CType(field, PDFCheckBoxField).Checked
            ElseIf TypeOf control Is TextBox Then
                Dim edit As TextBox = CType(control, TextBox)
                edit.ReadOnly = field.ReadOnly
                edit.MaxLength = If(CType(field, PDFTextBoxField).MaxLength > 0, CType(field, PDFTextBoxField).MaxLength, 32767)
                If edit.Text <> CStr(field.Value) Then edit.Text = CStr(field.Value)
            ElseIf TypeOf control Is ComboBox Then
                control.Text = CStr(field.Value)
            End If
        End Sub
    End Class

End Namespace
