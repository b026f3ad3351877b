' Working replacement for the O2S PDF4NET library document and PDFFile.MergeFiles, written from the
' control's calls. Fields are read through the PDFView4NET replacement; merging hands on to PDFsharp.
Imports System.Collections.Generic
Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports O2S.Components.PDF4NET.Forms

Namespace O2S.Components.PDF4NET

    ''' <summary>The "library document": a PDF's fields and their values, kept in memory.</summary>
    Public Class PDFDocument
        Private ReadOnly fields As PDFFieldCollection

        Public Sub New(path As String)
            Dim document As New PDFView4NET.PDFDocument()
            document.Load(path)
            fields = Wrap(document)
        End Sub

        Public Sub New(stream As Stream)
            Dim document As New PDFView4NET.PDFDocument()
            document.Load(stream)
            fields = Wrap(document)
        End Sub

        Private Shared Function Wrap(document As PDFView4NET.PDFDocument) As PDFFieldCollection
            Dim list As New List(Of PDFField)
            For Each inner As PDFView4NET.Forms.PDFField In document.Form.Fields
                If TypeOf inner Is PDFView4NET.Forms.PDFCheckBoxField Then
                    list.Add(New PDFCheckBoxField(inner))
                ElseIf TypeOf inner Is PDFView4NET.Forms.PDFTextBoxField Then
                    list.Add(New PDFTextBoxField(inner))
                Else
                    list.Add(New PDFField(inner))
                End If
            Next
            Return New PDFFieldCollection(list)
        End Function

        ''' <summary>
        ''' The stub keeps this but never reads it, while the O2S library reads its serial number to
        ''' license the component.
        ''' </summary>
        Public Property SerialNumber As String

        Public ReadOnly Property Form As PDFForm
            Get
                Return New PDFForm(fields)
            End Get
        End Property
    End Class

    Public Class PDFForm
        Friend Sub New(fields As PDFFieldCollection)
            Me.Fields = fields
        End Sub

        Public ReadOnly Property Fields As PDFFieldCollection
    End Class

End Namespace

Namespace O2S.Components.PDF4NET.Forms

    ''' <summary>
    ''' Only check boxes and text boxes have names in this stub; the library's enum also lists the
    ''' other PDF field kinds, such as push buttons, radio buttons, list boxes and signatures.
    ''' </summary>
    Public Enum PDFFieldType
        CheckBox = 1
        TextBox = 2
    End Enum

    Public Class PDFFieldCollection
        Inherits O2S.Components.NamedCollection(Of PDFField)

        Friend Sub New(fields As IEnumerable(Of PDFField))
            MyBase.New(fields, Function(f) f.Name)
        End Sub
    End Class

    Public Class PDFField
        Friend ReadOnly Inner As PDFView4NET.Forms.PDFField

        Friend Sub New(inner As PDFView4NET.Forms.PDFField)
            Me.Inner = inner
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Inner.Name
            End Get
        End Property

        Public ReadOnly Property Type As PDFFieldType
            Get
                Return CType(CInt(Inner.Type), PDFFieldType)
            End Get
        End Property

        ''' <summary>A String for text fields, "" when empty, never Nothing.</summary>
        Public Property Value As Object
            Get
                Return Inner.Value
            End Get
            Set(value As Object)
                Inner.Value = value
            End Set
        End Property
    End Class

    Public Class PDFTextBoxField
        Inherits PDFField

        Friend Sub New(inner As PDFView4NET.Forms.PDFField)
            MyBase.New(inner)
        End Sub

        Public Property Text As String
            Get
                Return CStr(Value)
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property

        Public Property DefaultValue As String
            Get
                Return CType(Inner, PDFView4NET.Forms.PDFTextBoxField).DefaultValue
            End Get
            Set(value As String)
                CType(Inner, PDFView4NET.Forms.PDFTextBoxField).DefaultValue = value
            End Set
        End Property
    End Class

    Public Class PDFCheckBoxField
        Inherits PDFField

        Friend Sub New(inner As PDFView4NET.Forms.PDFField)
            MyBase.New(inner)
        End Sub

        Public Property Checked As Boolean
            Get
                Return CType(Inner, PDFView4NET.Forms.PDFCheckBoxField).Checked
            End Get
            Set(value As Boolean)
                CType(Inner, PDFView4NET.Forms.PDFCheckBoxField).Checked = value
            End Set
        End Property
    End Class

End Namespace

Namespace O2S.Components.PDF4NET.PDFFile

    Public Class PDFFile
        ''' <summary>
        ''' The stub stores this but never reads it, while the library reads its serial number to
        ''' license merging.
        ''' </summary>
        Public Shared Property SerialNumber As String

        Public Shared Sub MergeFiles(outputPath As String, inputPaths As String())
            Dim inputs As New List(Of Stream)
            Try
                For Each path As String In inputPaths
                    inputs.Add(New FileStream(path, FileMode.Open, FileAccess.Read))
                Next
                Using output As New FileStream(outputPath, FileMode.Create)
                    MergeFiles(output, inputs.ToArray())
                End Using
            Finally
                For Each input As Stream In inputs
                    input.Dispose()
                Next
            End Try
        End Sub

        ''' <summary>Writes the pages of the inputs in order, with the fields of every input.</summary>
        Public Shared Sub MergeFiles(output As Stream, inputs As Stream())
            Dim merged As New PdfSharp.Pdf.PdfDocument()
            Dim fields As New PdfArray(merged)
            Dim acroForm As New PdfDictionary(merged)
            For Each input As Stream In inputs
                Using source As PdfSharp.Pdf.PdfDocument = PDFView4NET.PDFDocument.OpenFromStart(input, PdfDocumentOpenMode.Import)
                    Dim sourceForm As PdfDictionary = source.Internals.Catalog.Elements.GetDictionary("/AcroForm")
                    For Each page As PdfPage In source.Pages
                        Dim added As PdfPage = merged.AddPage(page)
                        Dim annots As PdfArray = added.Elements.GetArray("/Annots")
                        If annots Is Nothing Then Continue For
                        For Each item As PdfItem In annots.Elements
                            ' Each widget's top field (the widget itself or its last /Parent) is listed once.
                            Dim reference As PdfSharp.Pdf.Advanced.PdfReference = TryCast(item, PdfSharp.Pdf.Advanced.PdfReference)
                            Dim widget As PdfDictionary = TryCast(PDFView4NET.PDFDocument.Resolve(item), PdfDictionary)
                            If widget Is Nothing OrElse widget.Elements.GetName("/Subtype") <> "/Widget" Then Continue For
                            While widget.Elements.GetDictionary("/Parent") IsNot Nothing
                                reference = widget.Elements.GetReference("/Parent")
                                widget = widget.Elements.GetDictionary("/Parent")
                            End While
                            If Not fields.Elements.Contains(reference) Then fields.Elements.Add(reference)
                        Next
                    Next
                    If sourceForm IsNot Nothing AndAlso Not acroForm.Elements.ContainsKey("/DA") Then
                        acroForm.Elements.SetString("/DA", sourceForm.Elements.GetString("/DA"))
                    End If
                End Using
            Next
            acroForm.Elements("/Fields") = fields
            acroForm.Elements.SetBoolean("/NeedAppearances", True)
            merged.Internals.AddObject(acroForm)
            merged.Internals.Catalog.Elements.SetReference("/AcroForm", acroForm)
            merged.Save(output, False)
        End Sub
    End Class

End Namespace
