Imports System.IO
Imports System.Reflection
Imports Xunit

Public Class WindowTests
    Inherits ServiceTests

    <Fact>
    Sub TickImportsOnlyInsideTheWindowOvernightToo()
        Reset()
        ' With no arguments, only the schema is written and no profile rows.
        WriteProfiles()
        Globals.ImportBetweenEmail = "1"
        ' Timer1_Elapsed is private, so it is invoked through reflection with a null sender and
        ' null event args.
        Dim tick As MethodInfo = GetType(Service1).GetMethod("Timer1_Elapsed", BindingFlags.NonPublic Or BindingFlags.Instance)
        'start and end in hours from now, and whether a tick now imports
        For Each window In {({-1, 1, True}), ({-1, -2, True}), ({1, 2, False}), ({1, -1, False})}
            ' The logs are cleared on each pass, so the assertions see only this tick's lines.
            For Each logFile In Files("log")
                File.Delete(logFile)
            Next
            Globals.ImportBetweenStartEmail = Now.AddHours(window(0))
            Globals.ImportBetweenEndEmail = Now.AddHours(window(1))
            tick.Invoke(Service, {Nothing, Nothing})
            Assert.Equal(CBool(window(2)), LogText().Contains("Continue import"))
            Assert.Equal(Not CBool(window(2)), LogText().Contains("do NOT import"))
        Next
    End Sub
End Class
