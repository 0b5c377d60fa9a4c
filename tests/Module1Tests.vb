Imports System.IO
Imports Agilent.Agilent81150.Interop
Imports Xunit

Public Class Module1Tests

    ''' <summary>
    ''' This points Console at a StringWriter and supplies one line feed as input, so a wait for
    ''' Enter returns at once. It turns CRLF into LF so the expected text matches on any platform.
    ''' </summary>
    Private Shared Function Printed(Job As Action) As String
        Dim Out As New StringWriter
        Console.SetOut(Out)
        Console.SetIn(New StringReader(vbLf))
        Job()
        Return Out.ToString().Replace(vbCrLf, vbLf)
    End Function

    <Fact>
    Public Sub MainPrintsIdentityModelErrorQueueAndCloses()
        Dim Text = Printed(Sub() Module1.Main())
        ' At keeps the position of the last match, so each fragment must appear at or after the
        ' one before. IndexOf gives -1 when a fragment is absent or out of order.
        Dim At = 0
        For Each Part In {"Identifier:  Agilent81150", "Description: Stand-in", "InstrumentModel: 81150A",
                          "ErrorQuery: 0, No error", "Closing initialized driver...", "Done - Press Enter to Exit"}
            At = Text.IndexOf(Part, At)
            Assert.True(At >= 0, "missing in order: " & Part & vbLf & Text)
        Next
        Assert.DoesNotContain("Exception", Text)
    End Sub

    <Fact>
    Public Sub ReadInstruemtErrorPrintsEveryQueuedErrorThenStopsAtZero()
        Dim Driver As New Agilent81150Class
        Driver.Initialize("GPIB0::20::INSTR", False, False, "Simulate=true")
        Driver.Channels("Channel1").Pulse.DutyCycle = 35
        ' With a duty cycle of 35, a deviation of 40 gives 35 - 40 = -5 and 50 gives -15. Both are
        ' below 0, so each set queues a -221 error and keeps the old deviation.
        Driver.Channels("Channel1").PWM.DeviationDutyCycles = 40
        Driver.Channels("Channel1").PWM.DeviationDutyCycles = 50
        Dim Text = Printed(Sub() Module1.ReadInstruemtError(Driver))
        ' Both queued errors print oldest first, and the empty queue then reports 0, "No error",
        ' where printing stops.
        Assert.Equal(vbLf & "ErrorQuery: -221, Settings conflict" & vbLf & "ErrorQuery: -221, Settings conflict" &
                     vbLf & "ErrorQuery: 0, No error" & vbLf, Text)
    End Sub

End Class
