' The tests start the built program and the stand-in servers, whose ports are fixed: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared harness of the end-to-end tests: runs the built program, prepares a job folder with the
''' test declarations of Dati, reads back the job file the run wrote.
''' </summary>
Public Module Esecuzione

    ''' <summary>Runs the built exe, or the one given (mono, MONO_IOMAP=all, under xvfb-run -a); returns its exit code and its console output.</summary>
    Public Function Esegui(ByVal argomenti As String, ByRef output As String, Optional ByVal exe As String = Nothing) As Integer
        If exe Is Nothing Then exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UniEMensIndivAuto.exe")
        Dim psi As New ProcessStartInfo("xvfb-run", "-a mono """ & exe & """ " & argomenti) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' New temporary folder holding job.xml (the inner XML of Ambiente, then the FileDaElaborare
    ''' element) and copies of the named files of the tests' Dati folder; returns the job file's path.
    ''' </summary>
    Public Function NuovoLavoro(ByVal ambiente As String, ByVal fileDaElaborare As String, ByVal ParamArray dichiarazioni() As String) As String
        Dim cartella As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(cartella)
        For Each nome As String In dichiarazioni
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dati", nome), Path.Combine(cartella, nome))
        Next
        Dim percorso As String = Path.Combine(cartella, "job.xml")
        File.WriteAllText(percorso, "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<UniEMensIndivAutoInterface><Ambiente>" & ambiente & "</Ambiente>" & fileDaElaborare & "</UniEMensIndivAutoInterface>" & vbLf)
        Return percorso
    End Function

    ''' <summary>Folder of the built stand-in (stubs/StandIn), with its Collezioni.</summary>
    Public ReadOnly CartellaStandIn As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "StandIn", "bin", "Debug", "net48"))

    ''' <summary>Copy of the stand-in's collections in a new temporary folder, to be changed and served with New StandIn(copy).</summary>
    Public Function CopiaCollezioni() As String
        Dim origine As String = Path.Combine(CartellaStandIn, "Collezioni")
        Dim copia As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        For Each f As String In Directory.GetFiles(origine, "*", SearchOption.AllDirectories)
            Dim destinazione As String = Path.Combine(copia, f.Substring(origine.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(destinazione))
            File.Copy(f, destinazione)
        Next
        Return copia
    End Function

    ''' <summary>
    ''' Copy of the built program folder in a new temporary folder, with the setting chiave of its
    ''' config set to valore; returns the copied exe's path, to be passed to Esegui.
    ''' </summary>
    Public Function ProgrammaConImpostazioni(ByVal chiave As String, ByVal valore As String) As String
        Dim origine As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48"))
        Dim copia As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(copia)
        For Each f As String In Directory.GetFiles(origine)
            File.Copy(f, Path.Combine(copia, Path.GetFileName(f)))
        Next
        Dim config As String = Path.Combine(copia, "UniEMensIndivAuto.exe.config")
        File.WriteAllText(config, Text.RegularExpressions.Regex.Replace(File.ReadAllText(config), "(<add key=""" & chiave & """ value="")[^""]*", "${1}" & valore))
        Return Path.Combine(copia, "UniEMensIndivAuto.exe")
    End Function

    ''' <summary>The job file as the run wrote it back.</summary>
    Public Function Rileggi(ByVal jobFile As String) As XmlInterface.UniEMensIndivAutoInterface
        Return XmlInterface.UniEMensIndivAutoInterface.Restore(jobFile)
    End Function

End Module

''' <summary>
''' Runs stubs/StandIn's exe (optionally on another folder of collections, or with other checkpoint flags) until disposed; the
''' constructor returns once it prints "Pronto".
''' </summary>
Public Class StandIn
    Implements IDisposable

    Private ReadOnly _processo As Process
    Private ReadOnly _copia As String

    ''' <param name="checkpoints">When given, a temporary copy of the built stand-in runs, with this value as its setting Checkpoints (the flags IntegritaControlli answers).</param>
    Public Sub New(Optional ByVal cartellaCollezioni As String = Nothing, Optional ByVal checkpoints As String = Nothing)
        Dim exe As String = Path.Combine(CartellaStandIn, "StandIn.exe")
        If checkpoints IsNot Nothing Then
            _copia = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
            For Each f As String In Directory.GetFiles(CartellaStandIn, "*", SearchOption.AllDirectories)
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(_copia, f.Substring(CartellaStandIn.Length + 1))))
                File.Copy(f, Path.Combine(_copia, f.Substring(CartellaStandIn.Length + 1)))
            Next
            exe = Path.Combine(_copia, "StandIn.exe")
            File.WriteAllText(exe & ".config", Text.RegularExpressions.Regex.Replace(File.ReadAllText(exe & ".config"), "(<add key=""Checkpoints"" value="")[^""]*", "${1}" & checkpoints))
        End If
        Dim psi As New ProcessStartInfo("mono", """" & exe & """" & If(cartellaCollezioni Is Nothing, "", " """ & cartellaCollezioni & """")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        _processo = Process.Start(psi)
        Dim riga As String = _processo.StandardOutput.ReadLine()
        Dim letto As String = String.Empty
        While riga IsNot Nothing AndAlso riga <> "Pronto"
            letto &= riga & vbLf
            riga = _processo.StandardOutput.ReadLine()
        End While
        If riga Is Nothing Then
            Dispose()
            Throw New InvalidOperationException("Il sostituto dei server non si è avviato: " & letto)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _processo.HasExited Then _processo.Kill()
        _processo.WaitForExit()
        _processo.Dispose()
        If _copia IsNot Nothing Then Directory.Delete(_copia, True)
    End Sub

End Class
