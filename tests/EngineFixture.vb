Imports System.Net.Http
Imports System.Threading
Imports AlveZa
Imports AlveZa.Global

''' <summary>
''' The engine as Main runs it after the licence check (StartEngine, then the message loop), on a
''' copy of the sample configuration, shared by the tests of the "Engine" collection.
''' </summary>
Public Class EngineFixture
    Implements IDisposable

    Public ReadOnly DataPath As String
    Private ReadOnly _http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}

    Public Sub New()
        DataPath = CopySampleConfiguration()
        ' Its own port, so an engine already on the default port is not asked to take over.
        Args.Mappings("LISTENPORT") = "19439"
        Args.Mappings("NOLOCALUPDATE") = ""
        Args.Mappings("NODEFAULTPAGE") = ""
        Configuration.ConfigurationDataPath = DataPath
        Dim started As New ManualResetEventSlim
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     modMainProgram.StartEngine()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                                 started.Set()
                                 Application.Run()
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        started.Wait()
        If failure IsNot Nothing Then Throw New Exception("The engine did not start.", failure)
    End Sub

    ''' <summary>A fresh copy of src/SampleConfiguration (the test build copies it beside the tests).</summary>
    Public Shared Function CopySampleConfiguration() As String
        Dim source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleConfiguration")
        Dim target = Path.Combine(Path.GetTempPath(), "alveza-" & Guid.NewGuid.ToString("N"))
        For Each file In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim copy = Path.Combine(target, file.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            IO.File.Copy(file, copy)
        Next
        Return target & Path.DirectorySeparatorChar
    End Function

    ''' <summary>Sends GET /request to the engine's listener on 127.0.0.1 and returns the answer.</summary>
    Public Function Send(request As String) As String
        Return _http.GetStringAsync("http://127.0.0.1:" & modMainProgram.iListenPort & "/" & request).Result
    End Function

    ''' <summary>Runs action on the console's UI thread.</summary>
    Public Sub OnUi(action As Action)
        modMainProgram.DataservForm.Invoke(action)
    End Sub

    ''' <summary>Waits up to the timeout for the condition.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15) As Boolean
        Dim until = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > until Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _http.Dispose()
    End Sub

End Class

<CollectionDefinition("Engine")>
Public Class EngineCollection
    Implements ICollectionFixture(Of EngineFixture)
End Class
