Imports System.Runtime.InteropServices
Imports O2S.Components.PDFView4NET.Annotations
Imports O2S.Components.PDFView4NET.Graphics


Partial Public Class VelreLorInterop
    Inherits UserControl

#Region " Interfaces ======================================================================================================================================= "

#Region " _IPDFView Methods =============================================================================== "

    ''' <summary>
    ''' The host binds to these events late through IDispatch by DispId, so the Guid, each DispId
    ''' and each parameter order must stay fixed or existing hosts lose or misroute events.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch), _
     Guid("b04a05b5-5caa-42ae-af0d-5e711ab7b07e"), ComVisible(True)> _
     Public Interface __VelreLorInterop

        #Region " Standard Control Events  ==================================================== "

        <DispId(1)> _
        Sub Click()

        <DispId(2)> _
        Sub DblClick()

        #End Region

        #Region " PDFView Events ========================================================================== "

        ' Form mode events
        <DispId(3)> _
        Sub OnFieldButtonPressed(fieldKey As String)
        <DispId(4)> _
        Sub OnValidationFailure(fieldKey As String,
                                message As String)
        <DispId(5)> _
        Sub OnFormFieldEndEdit(fieldKey As String,
                               newFieldValue As String)
        ''' <summary>
        ''' The flag comes before the key, unlike the other field events.
        ''' </summary>
        <DispId(6)> _
        Sub OnFieldValueChange(isChanged As Boolean,
                               updatedKey As String)
        <DispId(7)> _
        Sub FieldKeyDown(fieldKey As String,
                         fieldValue As String)

        #End Region

    End Interface

#End Region

#End Region

End Class

#Region " Class Single Source Controls ==================================================================================================================== "

#Region " PDFView base class for Annotations =========================================================================================================== "

    ''' <summary>
    ''' Plain public fields with no defaults set here: strings start as Nothing, flags False and
    ''' MaxLength 0, and Short caps MaxLength at 32767.
    ''' </summary>
    Public Class FieldValidation

        Public MaxLength As Short

        Public RegExPattern As String
        Public Message As String
        Public LikePattern As String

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
        ''' Only DefaultBorderWidth is Public; these are Friend, so they are unseen outside this
        ''' assembly and by COM.
        ''' </summary>
        Friend Property DefaultHighlightColor As PDFDeviceColor
        Friend Property DefaultBorderStyle As PDFBorderStyle
        Friend Property DefaultBorderColor As PDFDeviceColor
        Public Property DefaultBorderWidth As Double

    End Class

#End Region

#End Region
