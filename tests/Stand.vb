Imports System.IO
Imports Xunit

' The tests share the stand-ins' state and the library's singletons, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What stubs/with-stubs.sh exports, for the tests that reach the stand-ins.
''' </summary>
Friend Module Stand

    Friend ReadOnly Property Db As String
        Get
            Return Environment.GetEnvironmentVariable("UTILITY_DB")
        End Get
    End Property

    Friend Sub Baglan()
        Assert.True(Start.SetConfig(Db, "test"))
    End Sub

    ''' <summary>
    ''' Waits up to the given seconds for a line of the stand-ins' request log that holds text.
    ''' </summary>
    Friend Async Function LogLine(text As String, Optional saniye As Integer = 10) As Task(Of String)
        Dim bitis = Date.Now.AddSeconds(saniye)
        Do
            Dim line = File.ReadAllLines(Environment.GetEnvironmentVariable("UTILITY_STUB_LOG")).FirstOrDefault(Function(l) l.Contains(text))
            If line IsNot Nothing OrElse Date.Now > bitis Then Return line
            Await Task.Delay(100)
        Loop
    End Function

    Friend Function LogText() As String
        Return File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Log", "E" & Date.Now.ToString("yyyyMMdd") & ".txt"))
    End Function

End Module
