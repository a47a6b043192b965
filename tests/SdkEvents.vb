Imports System.Reflection

''' <summary>
''' Calls a class's handler of an event of the SIP SDK or the TAPI control, as the licensed
''' component raises it. The stand-ins refuse their licence and raise none.
''' </summary>
Friend Module SdkEvents
    Friend Sub Raise(ByVal target As Object, ByVal handler As String, ParamArray args() As Object)
        target.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, args)
    End Sub
End Module
