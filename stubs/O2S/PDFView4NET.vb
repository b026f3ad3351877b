' Working replacement for the O2S PDFView4NET document model, written from the control's calls.
' The PDF work (loading AcroForm fields and widgets, saving them back) hands on to PDFsharp.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports O2S.Components.PDFView4NET.Annotations
Imports O2S.Components.PDFView4NET.Forms
Imports O2S.Components.PDFView4NET.Graphics

Namespace O2S.Components

    ''' <summary>A read-only list of fields, looked up by name (Nothing when absent) or index.</summary>
    Public Class NamedCollection(Of T As Class)
        Implements IEnumerable(Of T)

        Private ReadOnly items As List(Of T)
        Private ReadOnly keyOf As Func(Of T, String)

        Friend Sub New(items As IEnumerable(Of T), keyOf As Func(Of T, String))
            Me.items = New List(Of T)(items)
            Me.keyOf = keyOf
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As T
            Get
                Return items.Find(Function(x) keyOf(x) = name)
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

End Namespace

Namespace O2S.Components.PDFView4NET

    Public Class PDFDocument
        Private pdf As PdfSharp.Pdf.PdfDocument
        Private fieldList As List(Of PDFField)

        ''' <summary>Raised when code changes a field or widget, so that the viewer shows it.</summary>
        Friend Event Changed As EventHandler
        ''' <summary>Raised when a PDF is loaded into the document, also after a viewer was given it.</summary>
        Friend Event Loaded As EventHandler

        Shared Sub New()
            If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then
                PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
            End If
        End Sub

        Public Property SerialNumber As String

        Public Property Form As PDFForm

        Public Property Pages As PDFPageCollection

        Public Sub Load(path As String)
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read)
                Load(stream)
            End Using
        End Sub

        Public Sub Load(stream As Stream)
            Dim pageList As New List(Of PDFPage)
            fieldList = Open(stream)
            For i As Integer = 0 To pdf.Pages.Count - 1
                pageList.Add(New PDFPage(Me, i, pdf.Pages(i).Width.Point, pdf.Pages(i).Height.Point))
            Next
            Form = New PDFForm(fieldList)
            Pages = New PDFPageCollection(pageList)
            RaiseEvent Loaded(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Opens a copy of the stream (read from its start) with PDFsharp and reads its fields.</summary>
        Private Function Open(stream As Stream) As List(Of PDFField)
            pdf = OpenFromStart(stream, PdfDocumentOpenMode.Modify)
            Dim pageOf As New Dictionary(Of PdfDictionary, Integer)
            For i As Integer = 0 To pdf.Pages.Count - 1
                Dim annots As PdfArray = pdf.Pages(i).Elements.GetArray("/Annots")
                If annots IsNot Nothing Then
                    For Each item As PdfItem In annots.Elements
                        Dim widget As PdfDictionary = TryCast(Resolve(item), PdfDictionary)
                        If widget IsNot Nothing Then pageOf(widget) = i
                    Next
                End If
            Next
            Dim fields As New List(Of PDFField)
            Dim acroForm As PdfDictionary = pdf.Internals.Catalog.Elements.GetDictionary("/AcroForm")
            If acroForm IsNot Nothing Then ReadFields(acroForm.Elements.GetArray("/Fields"), "", pageOf, fields)
            Return fields
        End Function

        ''' <summary>Opens a copy of the stream with PDFsharp, read from position 0 wherever the stream stands.</summary>
        Friend Shared Function OpenFromStart(stream As Stream, mode As PdfDocumentOpenMode) As PdfSharp.Pdf.PdfDocument
            Dim copy As New MemoryStream()
            stream.Position = 0
            stream.CopyTo(copy)
            copy.Position = 0
            Return PdfReader.Open(copy, mode)
        End Function

        Private Sub ReadFields(fields As PdfArray, prefix As String, pageOf As Dictionary(Of PdfDictionary, Integer), into As List(Of PDFField))
            If fields Is Nothing Then Exit Sub
            For Each item As PdfItem In fields.Elements
                Dim dict As PdfDictionary = TryCast(Resolve(item), PdfDictionary)
                If dict Is Nothing Then Continue For
                Dim name As String = prefix & dict.Elements.GetString("/T")
                Dim kids As PdfArray = dict.Elements.GetArray("/Kids")
                Dim kidFields As Boolean = False
                If kids IsNot Nothing Then
                    For Each kid As PdfItem In kids.Elements
                        Dim kidDict As PdfDictionary = TryCast(Resolve(kid), PdfDictionary)
                        If kidDict IsNot Nothing AndAlso kidDict.Elements.ContainsKey("/T") Then kidFields = True
                    Next
                End If
                If kidFields Then
                    ReadFields(kids, name & ".", pageOf, into)
                    Continue For
                End If
                Dim field As PDFField = PDFField.Create(Me, dict, name)
                Dim widgetDicts As New List(Of PdfDictionary)
                If kids Is Nothing Then
                    widgetDicts.Add(dict)
                Else
                    For Each kid As PdfItem In kids.Elements
                        widgetDicts.Add(CType(Resolve(kid), PdfDictionary))
                    Next
                End If
                For Each widgetDict As PdfDictionary In widgetDicts
                    Dim page As Integer = 0
                    pageOf.TryGetValue(widgetDict, page)
                    field.Widgets.Add(New PDFFieldWidget(field, widgetDict, page))
                Next
                into.Add(field)
            Next
        End Sub

        Friend Shared Function Resolve(item As PdfItem) As PdfItem
            Dim reference As PdfSharp.Pdf.Advanced.PdfReference = TryCast(item, PdfSharp.Pdf.Advanced.PdfReference)
            If reference IsNot Nothing Then Return reference.Value
            Return item
        End Function

        Public Sub Save(path As String)
            Using stream As New FileStream(path, FileMode.Create)
                Save(stream)
            End Using
        End Sub

        Public Sub Save(stream As Stream)
            For Each field As PDFField In fieldList
                field.WriteBack()
            Next
            Dim acroForm As PdfDictionary = pdf.Internals.Catalog.Elements.GetDictionary("/AcroForm")
            If acroForm IsNot Nothing Then acroForm.Elements.SetBoolean("/NeedAppearances", True)
            Dim saved As New MemoryStream()
            pdf.Save(saved, False)
            saved.WriteTo(stream)
            ' PDFsharp saves a document once: the fields go on with a fresh copy of what was saved.
            Dim fresh As List(Of PDFField) = Open(saved)
            For i As Integer = 0 To fieldList.Count - 1
                fieldList(i).Dict = fresh(i).Dict
                For j As Integer = 0 To fieldList(i).Widgets.Count - 1
                    fieldList(i).Widgets(j).Dict = fresh(i).Widgets(j).Dict
                Next
            Next
        End Sub

        Friend Sub NotifyChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class PDFForm
        Private ReadOnly allFields As PDFFieldCollection

        Friend Sub New(fields As IEnumerable(Of PDFField))
            allFields = New PDFFieldCollection(fields)
        End Sub

        Public ReadOnly Property Fields As PDFFieldCollection
            Get
                Return allFields
            End Get
        End Property
    End Class

    Public Class PDFPage
        Private ReadOnly document As PDFDocument
        Private ReadOnly index As Integer

        Friend Sub New(document As PDFDocument, index As Integer, width As Double, height As Double)
            Me.document = document
            Me.index = index
            Me.Width = width
            Me.Height = height
        End Sub

        Friend ReadOnly Property Width As Double
        Friend ReadOnly Property Height As Double

        ''' <summary>The fields that have a widget on this page.</summary>
        Public ReadOnly Property Fields As PDFFieldCollection
            Get
                Dim onPage As New List(Of PDFField)
                For Each field As PDFField In document.Form.Fields
                    If field.Widgets.Exists(Function(w) w.PageIndex = index) Then onPage.Add(field)
                Next
                Return New PDFFieldCollection(onPage)
            End Get
        End Property
    End Class

    Public Class PDFPageCollection
        Inherits O2S.Components.NamedCollection(Of PDFPage)

        Friend Sub New(pages As IEnumerable(Of PDFPage))
            MyBase.New(pages, Function(p) Nothing)
        End Sub
    End Class

    ''' <summary>
    ''' Only two zoom modes exist in this stub, while the O2S enum has more.
    ''' </summary>
    Public Enum PDFZoomMode
        FitInView
        FitWidth
    End Enum

    ''' <summary>
    ''' Only the one-column layout exists here, while the O2S enum also has single-page and
    ''' two-column layouts.
    ''' </summary>
    Public Enum PDFPageDisplayLayout
        OneColumn
    End Enum

    Public Enum PDFRenderingProgressDisplayMode
        InvertImage
    End Enum

    Public Enum UserInteractiveWorkMode
        Standard
    End Enum

    Public Class FieldEditEventArgs
        Inherits EventArgs

        Friend Sub New(field As PDFField, widget As PDFFieldWidget)
            Me.Field = field
            Me.FieldWidget = widget
        End Sub

        Public ReadOnly Property Field As PDFField
        Public ReadOnly Property FieldWidget As PDFFieldWidget
    End Class

    Public Class FieldValidateEventArgs
        Inherits FieldEditEventArgs

        Friend Sub New(field As PDFField, widget As PDFFieldWidget)
            MyBase.New(field, widget)
        End Sub
    End Class

    Public Class FieldClickEventArgs
        Inherits FieldEditEventArgs

        Friend Sub New(field As PDFField, widget As PDFFieldWidget)
            MyBase.New(field, widget)
        End Sub
    End Class

End Namespace

Namespace O2S.Components.PDFView4NET.Forms

    ''' <summary>The same numbers as the control's own VelreLor.PDFFieldType for the shared members.</summary>
    Public Enum PDFFieldType
        CheckBox = 1
        TextBox = 2
        ComboBox = 4
        PushButton = 7
        CheckBoxField = CheckBox
        ButtonField = PushButton
    End Enum

    Public Enum PDFFieldWidgetVisibilityStatus
        Display
        Visible
        Hidden
        NoView
    End Enum

    Public Class PDFFieldCollection
        Inherits O2S.Components.NamedCollection(Of PDFField)

        Friend Sub New(fields As IEnumerable(Of PDFField))
            MyBase.New(fields, Function(f) f.Name)
        End Sub
    End Class

    Public Class PDFField
        Friend ReadOnly Document As PDFDocument
        Friend Dict As PdfDictionary
        Private ReadOnly fieldName As String
        Private ReadOnly fieldType As PDFFieldType
        Private isReadOnly As Boolean
        Protected fieldValue As String

        Friend Sub New(document As PDFDocument, dict As PdfDictionary, name As String, type As PDFFieldType)
            Me.Document = document
            Me.Dict = dict
            fieldName = name
            fieldType = type
            isReadOnly = (Flags(dict) And 1) <> 0
            fieldValue = If(TryCast(Inherited(dict, "/V"), PdfString)?.Value, "")
        End Sub

        Friend Shared Function Create(document As PDFDocument, dict As PdfDictionary, name As String) As PDFField
            ' Any /Ch field, list box as well as combo box, comes back as a text box typed
            ' ComboBox, and any other field type comes back as a plain text box. A /Btn field
            ' without the push-button flag comes back as a check box, radio buttons included. The
            ' O2S library gives radio button, combo box and list box fields classes of their own.
            Select Case Inherited(dict, "/FT")?.ToString()
                Case "/Btn"
                    If (Flags(dict) And 65536) <> 0 Then Return New PDFPushButtonField(document, dict, name)
                    Return New PDFCheckBoxField(document, dict, name)
                Case "/Ch"
                    Return New PDFTextBoxField(document, dict, name, PDFFieldType.ComboBox)
                Case Else
                    Return New PDFTextBoxField(document, dict, name)
            End Select
        End Function

        ''' <summary>An entry of the field or of its parents (field attributes are inherited).</summary>
        Friend Shared Function Inherited(dict As PdfDictionary, key As String) As PdfItem
            While dict IsNot Nothing
                If dict.Elements.ContainsKey(key) Then Return PDFDocument.Resolve(dict.Elements(key))
                dict = dict.Elements.GetDictionary("/Parent")
            End While
            Return Nothing
        End Function

        Friend Shared Function Flags(dict As PdfDictionary) As Integer
            Dim value As PdfInteger = TryCast(Inherited(dict, "/Ff"), PdfInteger)
            Return If(value Is Nothing, 0, value.Value)
        End Function

        Public ReadOnly Property Name As String
            Get
                Return fieldName
            End Get
        End Property

        Public ReadOnly Property Key As String
            Get
                Return fieldName
            End Get
        End Property

        Public ReadOnly Property Type As PDFFieldType
            Get
                Return fieldType
            End Get
        End Property

        Public ReadOnly Property Widgets As New PDFFieldWidgetCollection()

        Public Property [ReadOnly] As Boolean
            Get
                Return isReadOnly
            End Get
            Set(value As Boolean)
                isReadOnly = value
                Document.NotifyChanged()
            End Set
        End Property

        ''' <summary>The field's text ("" when empty, never Nothing); a check box gives its Boolean state.</summary>
        Public Overridable Property Value As Object
            Get
                Return fieldValue
            End Get
            Set(value As Object)
                fieldValue = If(value Is Nothing, "", value.ToString())
                Document.NotifyChanged()
            End Set
        End Property

        ''' <summary>Writes the value, the read-only flag and every widget's look into the PDF objects.</summary>
        Friend Overridable Sub WriteBack()
            Dict.Elements.SetInteger("/Ff", If(isReadOnly, Flags(Dict) Or 1, Flags(Dict) And Not 1))
            For Each widget As PDFFieldWidget In Widgets
                widget.WriteBack()
            Next
        End Sub
    End Class

    Public Class PDFTextBoxField
        Inherits PDFField

        Private length As Integer

        Friend Sub New(document As PDFDocument, dict As PdfDictionary, name As String, Optional type As PDFFieldType = PDFFieldType.TextBox)
            MyBase.New(document, dict, name, type)
            Dim maxLen As PdfInteger = TryCast(Inherited(dict, "/MaxLen"), PdfInteger)
            If maxLen IsNot Nothing Then length = maxLen.Value
            DefaultValue = TryCast(Inherited(dict, "/DV"), PdfString)?.Value
        End Sub

        Public Property Text As String
            Get
                Return fieldValue
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property

        Public Property DefaultValue As String

        ''' <summary>0 when the PDF sets no limit.</summary>
        Public Property MaxLength As Integer
            Get
                Return length
            End Get
            Set(value As Integer)
                length = value
                Document.NotifyChanged()
            End Set
        End Property

        Friend Overrides Sub WriteBack()
            MyBase.WriteBack()
            Dict.Elements.SetString("/V", fieldValue)
            If length > 0 Then Dict.Elements.SetInteger("/MaxLen", length) Else Dict.Elements.Remove("/MaxLen")
            If DefaultValue Is Nothing Then Dict.Elements.Remove("/DV") Else Dict.Elements.SetString("/DV", DefaultValue)
        End Sub
    End Class

    Public Class PDFPushButtonField
        Inherits PDFField

        Friend Sub New(document As PDFDocument, dict As PdfDictionary, name As String)
            MyBase.New(document, dict, name, PDFFieldType.PushButton)
        End Sub
    End Class

    Public Class PDFCheckBoxField
        Inherits PDFField

        Private isChecked As Boolean

        Friend Sub New(document As PDFDocument, dict As PdfDictionary, name As String)
            MyBase.New(document, dict, name, PDFFieldType.CheckBox)
            Dim state As PdfItem = Inherited(dict, "/V")
            isChecked = state IsNot Nothing AndAlso state.ToString() <> "/Off"
        End Sub

        Public Property Checked As Boolean
            Get
                Return isChecked
            End Get
            Set(value As Boolean)
                isChecked = value
                Document.NotifyChanged()
            End Set
        End Property

        Public Overrides Property Value As Object
            Get
                Return isChecked
            End Get
            Set(value As Object)
                Checked = CBool(value)
            End Set
        End Property

        ''' <summary>The name of the on state: the appearance other than /Off, else /Yes.</summary>
        Private Function OnState() As String
            For Each widget As PDFFieldWidget In Widgets
                Dim normal As PdfDictionary = widget.Dict.Elements.GetDictionary("/AP")?.Elements.GetDictionary("/N")
                If normal IsNot Nothing Then
                    For Each stateName As String In normal.Elements.Keys
                        If stateName <> "/Off" Then Return stateName
                    Next
                End If
            Next
            Return "/Yes"
        End Function

        Friend Overrides Sub WriteBack()
            MyBase.WriteBack()
            Dim state As String = If(isChecked, OnState(), "/Off")
            Dict.Elements.SetName("/V", state)
            For Each widget As PDFFieldWidget In Widgets
                widget.Dict.Elements.SetName("/AS", state)
            Next
        End Sub
    End Class

    Public Class PDFFieldWidgetCollection
        Inherits List(Of PDFFieldWidget)
    End Class

    Public Class PDFFieldWidget
        Friend ReadOnly Field As PDFField
        Friend Dict As PdfDictionary
        Friend ReadOnly PageIndex As Integer
        ''' <summary>The widget's rectangle in PDF points, origin at the bottom left of the page.</summary>
        Friend ReadOnly Rect As RectangleF
        Private look As New Dictionary(Of String, Object)

        Friend Sub New(field As PDFField, dict As PdfDictionary, pageIndex As Integer)
            Me.Field = field
            Me.Dict = dict
            Me.PageIndex = pageIndex
            Dim r As PdfRectangle = dict.Elements.GetRectangle("/Rect")
            Rect = New RectangleF(CSng(Math.Min(r.X1, r.X2)), CSng(Math.Min(r.Y1, r.Y2)), CSng(Math.Abs(r.Width)), CSng(Math.Abs(r.Height)))
            Dim mk As PdfDictionary = dict.Elements.GetDictionary("/MK")
            look("BackColor") = PDFDeviceColor.FromArray(mk?.Elements.GetArray("/BG"))
            look("BorderColor") = PDFDeviceColor.FromArray(mk?.Elements.GetArray("/BC"))
            Dim bs As PdfDictionary = dict.Elements.GetDictionary("/BS")
            look("BorderWidth") = If(bs IsNot Nothing AndAlso bs.Elements.ContainsKey("/W"), bs.Elements.GetReal("/W"), 1.0)
            look("BorderStyle") = If(bs?.Elements.GetName("/S") = "/I", PDFBorderStyle.Inset, PDFBorderStyle.Solid)
            Dim flags As Integer = dict.Elements.GetInteger("/F")
            look("VisibilityStatus") = If((flags And 2) <> 0, PDFFieldWidgetVisibilityStatus.Hidden,
                                       If((flags And 32) <> 0, PDFFieldWidgetVisibilityStatus.NoView, PDFFieldWidgetVisibilityStatus.Visible))
        End Sub

        Private Sub SetLook(name As String, value As Object)
            look(name) = value
            Field.Document.NotifyChanged()
        End Sub

        ''' <summary>Nothing when the PDF sets none.</summary>
        Public Property BackColor As PDFDeviceColor
            Get
                Return CType(look("BackColor"), PDFDeviceColor)
            End Get
            Set(value As PDFDeviceColor)
                SetLook("BackColor", value)
            End Set
        End Property

        Public Property BorderColor As PDFDeviceColor
            Get
                Return CType(look("BorderColor"), PDFDeviceColor)
            End Get
            Set(value As PDFDeviceColor)
                SetLook("BorderColor", value)
            End Set
        End Property

        Public Property BorderStyle As PDFBorderStyle
            Get
                Return CType(look("BorderStyle"), PDFBorderStyle)
            End Get
            Set(value As PDFBorderStyle)
                SetLook("BorderStyle", value)
            End Set
        End Property

        Public Property BorderWidth As Double
            Get
                Return CDbl(look("BorderWidth"))
            End Get
            Set(value As Double)
                SetLook("BorderWidth", value)
            End Set
        End Property

        Public Property VisibilityStatus As PDFFieldWidgetVisibilityStatus
            Get
                Return CType(look("VisibilityStatus"), PDFFieldWidgetVisibilityStatus)
            End Get
            Set(value As PDFFieldWidgetVisibilityStatus)
                SetLook("VisibilityStatus", value)
            End Set
        End Property

        ''' <summary>Shown on screen (Display, Visible).</summary>
        Friend ReadOnly Property IsShown As Boolean
            Get
                Return VisibilityStatus = PDFFieldWidgetVisibilityStatus.Display OrElse VisibilityStatus = PDFFieldWidgetVisibilityStatus.Visible
            End Get
        End Property

        Friend Sub WriteBack()
            Dim mk As PdfDictionary = Dict.Elements.GetDictionary("/MK")
            If mk Is Nothing Then
                mk = New PdfDictionary()
                Dict.Elements("/MK") = mk
            End If
            PDFDeviceColor.ToArray(mk, "/BG", BackColor)
            PDFDeviceColor.ToArray(mk, "/BC", BorderColor)
            Dim bs As New PdfDictionary()
            bs.Elements.SetReal("/W", BorderWidth)
            bs.Elements.SetName("/S", If(BorderStyle = PDFBorderStyle.Inset, "/I", "/S"))
            Dict.Elements("/BS") = bs
            Dim flags As Integer = Dict.Elements.GetInteger("/F") And Not (2 Or 32) Or 4
            If VisibilityStatus = PDFFieldWidgetVisibilityStatus.Hidden Then flags = flags Or 2
            If VisibilityStatus = PDFFieldWidgetVisibilityStatus.NoView Then flags = flags Or 32
            Dict.Elements.SetInteger("/F", flags)
        End Sub
    End Class

End Namespace

Namespace O2S.Components.PDFView4NET.Graphics

    Public Class PDFDeviceColor
        Friend Property Color As Color

        Friend Shared Function FromArray(values As PdfArray) As PDFDeviceColor
            If values Is Nothing OrElse values.Elements.Count = 0 Then Return Nothing
            Dim c(values.Elements.Count - 1) As Double
            For i As Integer = 0 To c.Length - 1
                c(i) = values.Elements.GetReal(i)
            Next
            Select Case c.Length
                Case 1
                    Return New PDFRgbColor(Color.FromArgb(CInt(c(0) * 255), CInt(c(0) * 255), CInt(c(0) * 255)))
                Case 3
                    Return New PDFRgbColor(Color.FromArgb(CInt(c(0) * 255), CInt(c(1) * 255), CInt(c(2) * 255)))
                Case Else
                    Return New PDFRgbColor(Color.FromArgb(CInt((1 - c(0)) * (1 - c(3)) * 255), CInt((1 - c(1)) * (1 - c(3)) * 255), CInt((1 - c(2)) * (1 - c(3)) * 255)))
            End Select
        End Function

        ''' <summary>Writes the colour as an RGB array; none, or a transparent one, writes an empty array.</summary>
        Friend Shared Sub ToArray(target As PdfDictionary, key As String, color As PDFDeviceColor)
            Dim values As New PdfArray()
            If color IsNot Nothing AndAlso color.Color.A > 0 Then
                values.Elements.Add(New PdfReal(color.Color.R / 255.0))
                values.Elements.Add(New PdfReal(color.Color.G / 255.0))
                values.Elements.Add(New PdfReal(color.Color.B / 255.0))
            End If
            target.Elements(key) = values
        End Sub
    End Class

    Public Class PDFRgbColor
        Inherits PDFDeviceColor

        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class

End Namespace

Namespace O2S.Components.PDFView4NET.Annotations

    Public Enum PDFBorderStyle
        Solid
        Inset
    End Enum

End Namespace

Namespace O2S.Components.PDFView4NET.Printing

    Public Class PDFPrintContent
        Public Shared ReadOnly Property All As New PDFPrintContent()
    End Class

End Namespace
