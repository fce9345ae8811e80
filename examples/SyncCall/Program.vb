Imports System.Web.Script.Serialization

''' <summary>
''' Does the calling program's part: creates the library, calls the public function named by the
''' first argument with the other arguments, and prints what comes back.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: SyncCall.exe FunctionName [argument ...]")
            Return 2
        End If
        Dim library As New Global.SyncProcessFunctionLibrary.SyncProcessFunctionLibrary
        Dim arguments As Object() = args.Skip(1).Cast(Of Object)().ToArray()
        Dim result As Object = CallByName(library, args(0), CallType.Method, arguments)
        If TypeOf result Is IDictionary Then
            Console.WriteLine(New JavaScriptSerializer().Serialize(result))
        Else
            Console.WriteLine(result)
        End If
        Return 0
    End Function

End Module
