Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out the files that the program reads beside its exe and reaches into its forms. The
''' runner sits in the test output folder, which is Application.StartupPath.
''' </summary>
Friend Module Startup

    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>
    ''' The shipped config.ini, cty.csv, QRZ_CONFIG.ini of the stand-in server and
    ''' Maps\DM79HM.png, fresh for each test. A setting such as "Use24HourClock=True" replaces the
    ''' shipped line of that key.
    ''' </summary>
    Function ResetStartupFolder(ParamArray settings As String()) As String
        Dim folder As String = Application.StartupPath
        Dim seed As String = Path.Combine(folder, "seed")
        Dim maps As String = Path.Combine(folder, "Maps")
        If Directory.Exists(maps) Then Directory.Delete(maps, True)
        Directory.CreateDirectory(maps)
        File.Copy(Path.Combine(seed, "DM79HM.png"), Path.Combine(maps, "DM79HM.png"))
        File.Copy(Path.Combine(seed, "cty.csv"), Path.Combine(folder, "cty.csv"), True)
        File.Copy(Path.Combine(seed, "QRZ_CONFIG.ini"), Path.Combine(folder, "QRZ_CONFIG.ini"), True)
        Dim lines As String() = File.ReadAllLines(Path.Combine(seed, "config.ini"))
        For Each setting As String In settings
            Dim key As String = setting.Substring(0, setting.IndexOf("="c) + 1)
            lines = Array.ConvertAll(lines, Function(line) If(line.StartsWith(key), setting, line))
        Next
        File.WriteAllLines(ConfigPath(), lines)
        Return folder
    End Function

    Function ConfigPath() As String
        Return Path.Combine(Application.StartupPath, "config.ini")
    End Function

    Function ReadConfig() As IniFile
        Dim ini As New IniFile()
        ini.Load(ConfigPath())
        Return ini
    End Function

    ''' <summary>
    ''' The main window as the program opens it, loaded from the startup folder.
    ''' </summary>
    Function ShowMain() As frmMain
        Dim form As New frmMain()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Runs the action on the next modal window, a dialog or a message box, once it is open.
    ''' </summary>
    Sub WhenModal(action As Action(Of Form))
        Dim poll As New Timer() With {.Interval = 50}
        AddHandler poll.Tick,
            Sub()
                For Each open As Form In Application.OpenForms
                    If open.Modal AndAlso open.Visible Then
                        poll.Dispose()
                        action(open)
                        Return
                    End If
                Next
            End Sub
        poll.Start()
    End Sub

    Function Member(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, Hidden).GetValue(target), T)
    End Function

    Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        Dim type As Type = If(TypeOf target Is Type, CType(target, Type), target.GetType())
        Return type.GetMethod(name, Hidden).Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function

    Function Text(target As Object, name As String) As String
        Return Member(Of Control)(target, name).Text
    End Function

    Sub Click(target As Object, name As String)
        Member(Of Button)(target, name).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The stand-in QRZ server on a free loopback port, with QRZ_XML_URL pointing the MSXML
    ''' stand-in at it. Its log lists each login and lookup.
    ''' </summary>
    Function StartQrzServer(log As TextWriter, Optional port As Integer = 0) As Global.QrzServer.QrzServer
        If port = 0 Then
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        Dim server As New Global.QrzServer.QrzServer(Path.Combine(Application.StartupPath, "qrz_data.xml"), port, log)
        server.Start()
        Environment.SetEnvironmentVariable("QRZ_XML_URL", "http://127.0.0.1:" & port & "/xml/current/")
        Return server
    End Function

End Module
