Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out the files that the program reads beside its exe and reaches into its forms. The
''' runner sits in the test output folder, which is Application.StartupPath.
''' </summary>
Friend Module Startup

    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>
    ''' The shipped config.ini, cty.csv and Maps\DM79HM.png, fresh for each test. Lines given
    ''' replace the config.ini text.
    ''' </summary>
    Function ResetStartupFolder(ParamArray configLines As String()) As String
        Dim folder As String = Application.StartupPath
        Dim seed As String = Path.Combine(folder, "seed")
        Dim maps As String = Path.Combine(folder, "Maps")
        If Directory.Exists(maps) Then Directory.Delete(maps, True)
        Directory.CreateDirectory(maps)
        File.Copy(Path.Combine(seed, "DM79HM.png"), Path.Combine(maps, "DM79HM.png"))
        File.Copy(Path.Combine(seed, "cty.csv"), Path.Combine(folder, "cty.csv"), True)
        File.Copy(Path.Combine(seed, "config.ini"), Path.Combine(folder, "config.ini"), True)
        If configLines.Length > 0 Then File.WriteAllLines(Path.Combine(folder, "config.ini"), configLines)
        Return folder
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

    Function Member(Of T)(target As Object, name As String) As T
        Return CType(target.GetType().GetField(name, Hidden).GetValue(target), T)
    End Function

    Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, Hidden).Invoke(target, args)
    End Function

    Function Text(target As Object, name As String) As String
        Return Member(Of Control)(target, name).Text
    End Function

End Module
