Imports System.Drawing
Imports Ralvaria.Networking
Imports Ralvaria.Utilities

''' <summary>
''' Serves the library's echo handler on localhost, calls it once through HttpGet, then serves
''' until Enter or the end of input. Usage: mono Example.exe [port]
''' </summary>
Module Program
    Private Sub WriteLog(sMsg As String, iType As Logging.LOG_TYPE, iSource As Logging.LOG_SOURCE)
        Console.WriteLine(iType.ToString() & ": " & sMsg)
    End Sub

    Function Main(args As String()) As Integer
        Dim iPort As Integer = If(args.Length > 0, CInt(args(0)), 26000)
        Dim ws As New cSimpleWebService(AddressOf cSimpleWebService.PostOrGet, SystemIcons.Application, AddressOf WriteLog)
        If ws.StartHost(Of ISimpleWebService)("", iPort) Is Nothing Then Return 1
        Console.WriteLine("HttpGet returned: " & HttpGet("http://localhost:" & iPort & "/hello?name=world"))
        Console.WriteLine("Serving on http://localhost:" & iPort & "/ until Enter or the end of input.")
        Console.ReadLine()
        ws.StopHost()
        Return 0
    End Function
End Module
