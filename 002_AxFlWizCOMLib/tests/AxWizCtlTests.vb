Imports AxFlWizCOMLib
Imports Xunit

''' <summary>
''' Calls PadEvent on an AxWizCtlEventMulticaster wrapping a control and checks the control's
''' PadEvent reaches the handler once, with the control as sender and the three values in the event
''' args, and that after RemoveHandler a further call reaches nobody.
''' </summary>
Public Class AxWizCtlTests

    <Fact>
    Public Sub PadEvent_ReachesHandlersThroughTheMulticaster_WithTheControlAsSender()
        Dim ctl As New AxWizCtl
        Dim received As New List(Of Tuple(Of Object, _IWizCtlEvents_PadEventEvent))
        Dim handler As _IWizCtlEvents_PadEventEventHandler = Sub(sender, e) received.Add(Tuple.Create(sender, e))
        AddHandler ctl.PadEvent, handler
        Dim multicaster As New AxWizCtlEventMulticaster(ctl)

        multicaster.PadEvent("pad", "OK", 1)
        Assert.Single(received)
        Assert.Same(ctl, received(0).Item1)
        Assert.Equal({"pad", "OK", 1}, {received(0).Item2.wizCtl, received(0).Item2.id, received(0).Item2.eventType})

        RemoveHandler ctl.PadEvent, handler
        multicaster.PadEvent("pad", "Cancel", 1)
        Assert.Single(received)
    End Sub

End Class
