' Connects the PDFView4NET viewer's field events to the events this control exposes to its host,
' and reads and writes the executable's appSettings. Viewer handlers turn field activity into
' calls on private raiser methods. Those methods fire the host events and show any exception a
' host handler throws in a message box titled _errorMessageTitle. The raisers check _pdfFormType
' in opposite ways: end-of-edit events fire only when it is not NONE, while value-change and
' key-down events fire only when it is NONE. A button field's first appearance is stored in the
' Default properties of pdf4vbFormFieldWidgets before its colors are cleared for editing.
Imports O2S.Components.PDFView4NET
Imports O2S.Components.PDF4NET.PDFFile
Imports O2S.Components.PDF4NET.Graphics.Fonts
Imports O2S.Components.PDFView4NET.Annotations
Imports O2S.Components.PDFView4NET.Forms
Imports O2S.Components.PDFView4NET.PDFFile
Imports O2S.Components.PDFView4NET.Printing
Imports System.Drawing.Printing
Imports O2S.Components.PDFView4NET.Actions
Imports System.Drawing
Imports System.Xml
Imports System.ComponentModel
Imports System.Configuration
Imports System.Runtime.InteropServices

Partial Public Class VelreLorInterop
    Inherits System.Windows.Forms.UserControl
#Region "Variables"


#Region "XML Data"


#End Region

#End Region



    ''' <summary>
    ''' For a checkbox, starting an edit is a toggle, so the new value is reported at once as the
    ''' negation of the current Checked state; an unchecked box is reported as "True". Exit Try then
    ''' skips the button-field branch.
    ''' </summary>
    Private Sub pdfPageView_FieldBeginEdit(sender As Object, e As O2S.Components.PDFView4NET.FieldEditEventArgs) Handles pdfView4NetDisplay.FieldBeginEdit

        Trace.WriteLine("entering pdfPageView_FieldBeginEdit...")
        Try
            Trace.WriteLine("field type = " + e.Field.Type.ToString())
            If e.Field.Type() = O2S.Components.PDFView4NET.Forms.PDFFieldType.CheckBoxField Then
                Dim newValue As Boolean = Not (CType(e.Field, O2S.Components.PDFView4NET.Forms.PDFCheckBoxField).Checked)
                Trace.WriteLine("current checkbox value is " + newValue.ToString())
                Me.FormFieldEndEdit(e.Field.Name, newValue.ToString)
                Exit Try
            End If
            If e.Field.Type() = O2S.Components.PDFView4NET.Forms.PDFFieldType.ButtonField Then
                ' Each default is captured only while it is still unset, so the values taken from
                ' the first button edited are kept and later edits do not replace them.
                If pdf4vbFormFieldWidgets.DefaultHighlightColor Is Nothing Then

                    pdf4vbFormFieldWidgets.DefaultHighlightColor = e.FieldWidget.BackColor

                End If
                ' A width of 0 counts as unset, so if the first button's real width is 0 the next
                ' button edited supplies the width.
                If pdf4vbFormFieldWidgets.DefaultBorderWidth = 0 Then

                    pdf4vbFormFieldWidgets.DefaultBorderWidth = e.FieldWidget.BorderWidth

                End If
                ' Border style is an enum, so comparing it with Nothing compares it with the
                ' enum's default value, and that value counts as unset.
                If pdf4vbFormFieldWidgets.DefaultBorderStyle = Nothing Then

                    pdf4vbFormFieldWidgets.DefaultBorderStyle = e.FieldWidget.BorderStyle

                End If
                If pdf4vbFormFieldWidgets.DefaultBorderColor Is Nothing Then

                    pdf4vbFormFieldWidgets.DefaultBorderColor = e.FieldWidget.BorderColor

                End If
                ' Remove field colors before displaying edit control
                e.FieldWidget.BackColor = New O2S.Components.PDFView4NET.Graphics.PDFRgbColor(System.Drawing.Color.Transparent)
                e.FieldWidget.BorderStyle = O2S.Components.PDFView4NET.Annotations.PDFBorderStyle.Solid
                e.FieldWidget.BorderColor = New O2S.Components.PDFView4NET.Graphics.PDFRgbColor(System.Drawing.Color.Transparent)
                e.FieldWidget.BorderWidth = 0
            End If

        Catch ex As Exception
            ' Exceptions are shown to the user and are not passed back into the viewer's event
            ' dispatch.
            MsgBox(ex.Message, vbExclamation, _errorMessageTitle)
        End Try

        Trace.WriteLine("leaving pdfPageView_FieldBeginEdit...")

    End Sub

    ' The host binds to the events late through IDispatch by DispId (event interface
    ' __VelreLorInterop, Guid EventsId), so each DispId and each parameter order must stay fixed
    ' or existing hosts lose or misroute events. Click and DblClick are DispIds 1 and 2.
    <DispId(3)> Public Event OnFieldButtonPressed As OnFieldButtonPressedEventHandler

    <DispId(4)> Public Event OnValidationFailure As OnValidationFailureEventHandler


    <DispId(5)> Public Event OnFormFieldEndEdit As OnFormFieldEndEditEventHandler

    <DispId(6)> Public Event OnFieldValueChange As OnFieldValueChangeEventHandler

    <DispId(7)> Public Event FieldKeyDown As FieldKeyDownEventHandler

    Public Delegate Sub ClickEventHandler()

    Public Delegate Sub DblClickEventHandler()

    Public Delegate Sub FieldKeyDownEventHandler(ByVal fieldKey As String, ByVal fieldValue As String)

    Public Delegate Sub OnFieldButtonPressedEventHandler(ByVal fieldKey As String)

    Public Delegate Sub OnFieldValueChangeEventHandler(ByVal isChanged As Boolean, ByVal updatedKey As String)

    Public Delegate Sub OnFormFieldEndEditEventHandler(ByVal fieldKey As String, ByVal newFieldValue As String)

    Public Delegate Sub OnValidationFailureEventHandler(ByVal fieldKey As String, ByVal message As String)

    ''' <summary>
    ''' Reports a finished edit to the host as text; checkbox values arrive as "True" or "False"
    ''' from Boolean.ToString. Nothing is raised when _pdfFormType is NONE.
    ''' </summary>
    Private Sub FormFieldEndEdit(ByVal fieldKey As String, ByVal newFieldValue As String)

        If _pdfFormType = PdfFormType.NONE Then
            Exit Sub
        End If

        ' A host handler that throws is reported in a message box, so the exception does not
        ' return into the viewer handler that called this.
        Try
            RaiseEvent OnFormFieldEndEdit(fieldKey, newFieldValue)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, _errorMessageTitle)
        End Try

    End Sub

    ''' <summary>
    ''' This check is the reverse of FormFieldEndEdit, so this event is raised only while
    ''' _pdfFormType is NONE.
    ''' </summary>
    Private Sub FieldValueChange(ByVal isChanged As Boolean, ByVal updatedKey As String)

        If _pdfFormType <> PdfFormType.NONE Then
            Exit Sub
        End If

        Try
            RaiseEvent OnFieldValueChange(isChanged, updatedKey)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, _errorMessageTitle)
        End Try

    End Sub
    ''' <summary>
    ''' Uses the same check as FieldValueChange, so it is raised only while _pdfFormType is NONE.
    ''' </summary>
    Private Sub KeyDownEvent_Field(ByVal _fieldKey As String, _fieldValue As String)

        If _pdfFormType <> PdfFormType.NONE Then
            Exit Sub
        End If
        Try
            RaiseEvent FieldKeyDown(_fieldKey, _fieldValue)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, _errorMessageTitle)
        End Try

    End Sub
    ''' <summary>
    ''' Validation failures and button presses are raised whatever the value of _pdfFormType.
    ''' </summary>
    Private Sub ValidationFailed(ByVal fieldKey As String, ByVal message As String)

        Try
            RaiseEvent OnValidationFailure(fieldKey, message)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, _errorMessageTitle)
        End Try

    End Sub

    Private Sub FieldButtonPressed(ByVal fieldKey As String)

        Try
            RaiseEvent OnFieldButtonPressed(fieldKey)
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, _errorMessageTitle)
        End Try

    End Sub


    ''' <summary>
    ''' Has no Handles clause, so it runs only when attached with AddHandler; it only traces entry.
    ''' </summary>
    Private Sub pdfPageView_Validated(sender As Object, e As EventArgs)
        Trace.WriteLine("entering pdfPageView_Validated...")
    End Sub

    ''' <summary>
    ''' Only traces; e is left untouched, so the viewer's validation goes ahead unchanged.
    ''' </summary>
    Private Sub pdfPageView_FieldValidate(sender As Object, e As O2S.Components.PDFView4NET.FieldValidateEventArgs) Handles pdfView4NetDisplay.FieldValidate
        Trace.WriteLine("entering pdfPageView_FieldValidate...")
    End Sub
    Private Sub pdfPageView_Validating(sender As Object, e As CancelEventArgs)
        Trace.WriteLine("entering pdfPageView_Validating...")


    End Sub
#Region "Settings"


#End Region


    Private Sub pdfPageView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pdfView4NetDisplay.Load

        Trace.WriteLine("entering pdfPageView_Load...")
    End Sub


    ''' <summary>
    ''' Every clicked field is reported to the host as a button press under its name, whatever its
    ''' type.
    ''' </summary>
    Private Sub pdfPageView_FieldClick(sender As Object, e As FieldClickEventArgs) Handles pdfView4NetDisplay.FieldClick
        FieldButtonPressed(e.Field.Name)
    End Sub

    ''' <summary>
    ''' Returns the appSettings value for key. The result is Nothing when the key is absent, as
    ''' NameValueCollection's indexer returns, and String.Empty when reading the configuration
    ''' throws.
    ''' </summary>
    Private Function GetConfigurationSetting(key As String) As String
        Dim result As String = String.Empty
        Try
            Trace.WriteLine("entering GetConfigurationSettings...")
            Dim appSetting As System.Collections.Specialized.NameValueCollection =
                System.Configuration.ConfigurationManager.AppSettings

            result = appSetting(key)
            ' Concatenating Nothing with a string treats it as empty, so a missing key logs just
            ' "result = ".
            Trace.WriteLine("result = " + result)
        Catch e As ConfigurationErrorsException
            MessageBox.Show("Error reading app settings")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Writes to the executable's own config file. A ConfigurationErrorsException is shown in the
    ''' message box; other failures reach the caller.
    ''' </summary>
    Public Sub AddUpdateAppSettings(key As String, value As String)
        Try
            Dim configFile As System.Configuration.Configuration =
                System.Configuration.ConfigurationManager.OpenExeConfiguration(
                    System.Configuration.ConfigurationUserLevel.None)

            Dim settings As System.Configuration.KeyValueConfigurationCollection = configFile.AppSettings.Settings

            ' The indexer yields Nothing for an absent key, so a new key is added and an existing
            ' one is overwritten in place; the key is never added twice.
            If IsNothing(settings(key)) Then
                settings.Add(key, value)
            Else
                settings(key).Value = value
            End If
            ' Modified mode writes only changed settings. Refreshing the section afterwards makes
            ' ConfigurationManager.AppSettings, as read by GetConfigurationSetting, reread the
            ' file instead of returning cached values.
            configFile.Save(System.Configuration.ConfigurationSaveMode.Modified)
            System.Configuration.ConfigurationManager.RefreshSection(configFile.AppSettings.SectionInformation.Name)

        Catch e As ConfigurationErrorsException
            MsgBox("Error writing app settings: " & e.Message, MsgBoxStyle.Exclamation, _errorMessageTitle)
        End Try
    End Sub

End Class
