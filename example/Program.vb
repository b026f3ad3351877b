''' <summary>
''' The host's part, as a COM host would do it: a window with a docked VelreLorInterop that opens
''' what the arguments name, and each event the control raises written as a line to standard output.
''' </summary>
Module Program

    ''' <summary>
    ''' Arguments: 1040ES folder [filing status], 1041ES folder, W4 folder [0|1|2], or a PDF path
    ''' [form type, e.g. ES1040, for LoadForm]. The folder is an absolute path.
    ''' </summary>
    Public Sub Main(args As String())
        Dim window As New Form() With {.Text = "VelreLor host", .Width = 800, .Height = 900}
        Dim control As New VelreLorInterop() With {.Dock = DockStyle.Fill}
        window.Controls.Add(control)
        AddHandler control.OnFormFieldEndEdit, Sub(key, value)
                                                   Console.WriteLine("OnFormFieldEndEdit " & key & " = " & value)
                                                   control.ValidateFormFieldValue(key, value)
                                               End Sub
        AddHandler control.OnFieldValueChange, Sub(changed, key) Console.WriteLine("OnFieldValueChange " & changed & " " & key)
        AddHandler control.FieldKeyDown, Sub(key, value) Console.WriteLine("FieldKeyDown " & key & " = " & value)
        AddHandler control.OnValidationFailure, Sub(key, message) Console.WriteLine("OnValidationFailure " & key & ": " & message)
        AddHandler control.OnFieldButtonPressed, Sub(key) Console.WriteLine("OnFieldButtonPressed " & key)
        AddHandler control.Click, Sub() Console.WriteLine("Click")
        AddHandler control.DblClick, Sub() Console.WriteLine("DblClick")
        Dim arg As Func(Of Integer, String, String) = Function(i, otherwise) If(args.Length > i, args(i), otherwise)
        Select Case arg(0, "")
            Case "1040ES"
                control.Load1040ES(arg(1, ""), CInt(arg(2, "2")))
            Case "1041ES"
                control.Load1041ES(arg(1, ""))
            Case "W4"
                control.Load_W4Form(arg(1, ""), CInt(arg(2, "0")))
            Case Else
                If args.Length > 1 Then
                    control.LoadForm(args(0), CType([Enum].Parse(GetType(PdfFormType), args(1)), PdfFormType))
                Else
                    control.LoadPDF(arg(0, ""))
                End If
        End Select
        Application.Run(window)
    End Sub

End Module
