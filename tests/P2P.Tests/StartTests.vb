
''' <summary>
''' Checks that a newly started peer shows a listening port from 1024 to 29419 and a default user
''' name made from the minute and second.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub LoadShowsListeningPortAndDefaultUserName()
        Dim before As Date = Now
        Dim f As Form1 = Peers.Start()
        Dim after As Date = Now
        Try
            Assert.InRange(CInt(Find(Of Label)(f, "lblPort").Text), 1024, 29419)
            ' The clock may tick during Start, so the name may match either the time before or the
            ' time after.
            Assert.Contains(Find(Of TextBox)(f, "txtUser").Text, {"user" & Minute(before) & Second(before), "user" & Minute(after) & Second(after)})
        Finally
            Peers.Close(f)
        End Try
    End Sub
End Class
