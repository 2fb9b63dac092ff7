' Checks a key file as a calling program does: KeyFileControllerExample.exe Client|Master|Server [key file or folder]
Module Program
    Sub Main(ByVal args() As String)
        Dim application As BoardApplicationEnum = [Enum].Parse(GetType(BoardApplicationEnum), args(0), True)
        Dim keyPath As String = If(args.Length > 1, args(1), String.Empty)
        Dim controller As New KeyController(application, keyPath)
        Console.WriteLine("GetKeyErrorMessage: " & controller.GetKeyErrorMessage)
        For Each entry As KeyValuePair(Of String, String) In controller.GetKeyProperties()
            Console.WriteLine(entry.Key & ": " & entry.Value)
        Next
    End Sub
End Module
