''' <summary>
''' Helpers for hosting the control through ActiveX / COM: OLE colours and the focus and
''' validation relay that the COM host does not run for the controls inside the user control.
''' </summary>
Friend Module ActiveXControlHelpers

    Public Function GetOleColorFromColor(ByVal color As Color) As Integer
        Return ColorTranslator.ToOle(color)
    End Function

    Public Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function

    ''' <summary>
    ''' Runs the control's validation relay when the control itself loses focus.
    ''' </summary>
    Public Sub HandleFocus(ByVal control As VelreLorInterop)
        control.ValidationHandler(control, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Attaches the handler to the LostFocus of the control and of every child, also of children
    ''' added later.
    ''' </summary>
    Public Sub WireUpHandlers(ByVal control As Control, ByVal handler As EventHandler)
        AddHandler control.LostFocus, handler
        AddHandler control.ControlAdded, Sub(sender As Object, e As ControlEventArgs) WireUpHandlers(e.Control, handler)
        For Each child As Control In control.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

End Module
