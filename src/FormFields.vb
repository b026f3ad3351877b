' Plain data holders for form fields: validation settings kept as public fields, a key and value
' pair set through its constructor, and default widget appearance typed with PDFView4NET graphics
' and annotation types. None of these classes holds any logic.
Imports System.Runtime.InteropServices
Imports O2S.Components.PDFView4NET.Annotations
Imports O2S.Components.PDFView4NET.Graphics


    Public Class FieldValidation

        Public MaxLength As Short

        Public RegExPattern As String
        Public Message As String
        Public LikePattern As String

        ''' <summary>
        ''' The three failure-replacement settings are independent fields, and nothing here ties
        ''' them together.
        ''' </summary>
        Public ReplaceFailureDefault As Boolean
        Public ReplaceFailureDefaultValue As String
        Public ReplaceFailureOverrideValue As String

        Public FormatType As String
        Public Uppercase As Boolean
        Public Lowercase As Boolean

    End Class

    Public Class FormFields

        Public Property FieldKey As String
        Public Property FieldValue As String

        Public Sub New(fieldKey As String, fieldValue As String)

            Me.FieldKey = fieldKey
            Me.FieldValue = fieldValue
        End Sub

    End Class

    <CLSCompliant(False)>
    Public Class FormFieldWidgets
        ''' <summary>
        ''' Friend properties are visible only inside this assembly, unlike the public
        ''' DefaultBorderWidth.
        ''' </summary>
        Friend Property DefaultHighlightColor As PDFDeviceColor
        Friend Property DefaultBorderStyle As PDFBorderStyle
        Friend Property DefaultBorderColor As PDFDeviceColor
        Public Property DefaultBorderWidth As Double

    End Class
