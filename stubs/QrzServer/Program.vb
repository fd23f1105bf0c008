Imports System.IO
Imports System.Threading

''' <summary>
''' Runs the stand-in QRZ XML server on 127.0.0.1 at the port given as the first argument, with
''' the records of qrz_data.xml beside this program, until it is stopped.
''' </summary>
Module Program

    Sub Main(args As String())
        Dim port As Integer = Integer.Parse(args(0))
        Dim dataFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "qrz_data.xml")
        Dim server As New QrzServer(dataFile, port, Console.Out)
        server.Start()
        Console.WriteLine("QRZ stand-in listening on http://127.0.0.1:" & port & "/xml/current/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
