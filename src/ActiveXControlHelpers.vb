''' <summary>
''' Helpers that let InteropConvert behave as an ActiveX control in a COM host: colours cross COM
''' as OLE_COLOR integers, and Leave, Validating and Validated are raised by the control itself
''' once focus has left it and all its children.
''' </summary>
Friend Module ActiveXControlHelpers

    Friend Function GetOleColorFromColor(ByVal color As Color) As Integer
        Return ColorTranslator.ToOle(color)
    End Function

    Friend Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function

    ''' <summary>
    ''' Hooks the handler to the LostFocus of the control and of every control inside it.
    ''' </summary>
    Friend Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
        AddHandler ctl.LostFocus, handler
        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

    ''' <summary>
    ''' Runs the leave-and-validate step for the control itself when it loses focus.
    ''' </summary>
    Friend Sub HandleFocus(ByVal ctl As InteropConvert)
        ctl.ValidationHandler(ctl, EventArgs.Empty)
    End Sub

End Module
