Imports ControllerStandIn

''' <summary>The main window, its connection dialog and the relay buttons.</summary>
Public Class BaseProgramTests
    Inherits ControllerFixture

    ''' <summary>Shows the main window; its Load opens the dialog, which answer fills and closes.</summary>
    Private Shared Function ShowMainWindow(ByVal answer As Action(Of Base.frmSelectConnection)) As Base.frmMain
        ' AnswerWindow starts its polling timer before calling Show, so the timer ticks inside the
        ' modal dialog's message loop that Load enters. Show, and so this function, returns only
        ' after answer has clicked OK and the dialog has gone.
        Dim main As New Base.frmMain()
        AnswerWindow(AddressOf main.Show, answer)
        Return main
    End Function

    Private Function ShowMainWindowOnNetwork() As Base.frmMain
        ' Points the dialog at the loopback address and the fixture controller's free port.
        ' Clicking OK is what ends the modal dialog and lets Load finish.
        Return ShowMainWindow(Sub(dialog)
                                  dialog.UsingSerialPort = False
                                  dialog.IPAddress = "127.0.0.1"
                                  dialog.PortNumber = controller.Port
                                  dialog.btnOK.PerformClick()
                              End Sub)
    End Function

    Private Function SavedSettings() As NCD.NCDComponent
        ' A fresh component holds only what was loaded from storage, so the asserts see the saved
        ' settings and not the window's live component.
        Dim saved As New NCD.NCDComponent()
        saved.LoadLastSetting()
        Return saved
    End Function

    <Test>
    Public Sub NetworkConnectionIsOpenedSavedAndPrefilledNextTime()
        Using main As Base.frmMain = ShowMainWindowOnNetwork()
            Assert.IsTrue(main.NcdComponent1.IsOpen)
            Assert.IsFalse(SavedSettings().UsingComPort)
            Assert.AreEqual("127.0.0.1", SavedSettings().IPAddress)
            Assert.AreEqual(controller.Port, SavedSettings().Port)
        End Using
        Dim prefilled As String = Nothing
        Using main As Base.frmMain = ShowMainWindow(Sub(dialog)
                                                        prefilled = dialog.UsingSerialPort & " " & dialog.IPAddress & ":" & dialog.PortNumber
                                                        dialog.btnOK.PerformClick()
                                                    End Sub)
            Assert.AreEqual("False 127.0.0.1:" & controller.Port, prefilled)
            Assert.IsTrue(main.NcdComponent1.IsOpen)
        End Using
    End Sub

    <Test>
    Public Sub RelayOneIsSwitchedOnAndOff()
        Using main As Base.frmMain = ShowMainWindowOnNetwork()
            main.TurnOnRelayOne.PerformClick()
            Assert.AreEqual("Successful", main.RelayStatusText.Text)
            Assert.IsTrue(controller.Relays(1))
            main.TurnOffRelayOne.PerformClick()
            Assert.AreEqual("Successful", main.RelayStatusText.Text)
            Assert.IsFalse(controller.Relays(1))
        End Using
    End Sub

    <Test>
    Public Sub RelayButtonsShowErrorOnceTheControllerHasGone()
        Using main As Base.frmMain = ShowMainWindowOnNetwork()
            ' The component was opened before the controller stopped, so each click meets a dead
            ' connection. The label is cleared between clicks so that the second Error must be
            ' written again rather than left over.
            controller.Stop()
            main.TurnOnRelayOne.PerformClick()
            Assert.AreEqual("Error", main.RelayStatusText.Text)
            main.RelayStatusText.Text = ""
            main.TurnOnRelayOne.PerformClick()
            Assert.AreEqual("Error", main.RelayStatusText.Text)
        End Using
    End Sub

    <Test>
    Public Sub DiscoveredControllerIsConnected()
        Dim announcing As New Controller(0, True)
        announcing.Start(True)
        Dim row As String = "127.0.0.1:" & announcing.Port
        Try
            Using main As Base.frmMain = ShowMainWindow(Sub(dialog)
                                                            Dim rows As ListView = CType(dialog.Controls.Find("listViewDevices", True).Single(), ListView)
                                                            ' Polling keeps the modal dialog open until the row
                                                            ' is listed. After 10 seconds WhenReady runs anyway,
                                                            ' and First then throws and fails the test.
                                                            WhenReady(Function() rows.Items.Cast(Of ListViewItem)().Any(Function(item) item.Text = row),
                                                                      Sub()
                                                                          rows.Items.Cast(Of ListViewItem)().First(Function(item) item.Text = row).Selected = True
                                                                          ' Setting Selected raises no Click, so Click is
                                                                          ' raised by reflection for the dialog to take the
                                                                          ' row before OK.
                                                                          DiscoveryTests.Click(rows)
                                                                          dialog.btnOK.PerformClick()
                                                                      End Sub)
                                                        End Sub)
                ' Both controllers took free ports, so a matching port shows that the window
                ' connected to the discovered one.
                Assert.AreEqual(announcing.Port, main.NcdComponent1.Port)
                main.TurnOnRelayOne.PerformClick()
                Assert.AreEqual("Successful", main.RelayStatusText.Text)
                Assert.IsTrue(announcing.Relays(1))
            End Using
        Finally
            ' TearDown stops only the fixture's controller, so this one is stopped here even when
            ' an assert fails.
            announcing.Stop()
        End Try
    End Sub

    <Test>
    Public Sub ComPortThatCannotBeOpenedLeavesTheComponentClosed()
        Using main As Base.frmMain = ShowMainWindow(Sub(dialog)
                                                        dialog.UsingSerialPort = True
                                                        dialog.PortName = "/dev/no-such-port"
                                                        dialog.Baudrate = 9600
                                                        dialog.btnOK.PerformClick()
                                                    End Sub)
            ' Opening the missing port fails, yet the settings below are still saved, and relay
            ' commands report Error on the closed component.
            Assert.IsFalse(main.NcdComponent1.IsOpen)
            main.TurnOnRelayOne.PerformClick()
            Assert.AreEqual("Error", main.RelayStatusText.Text)
            Assert.IsTrue(SavedSettings().UsingComPort)
            Assert.AreEqual("/dev/no-such-port", SavedSettings().PortName)
            Assert.AreEqual(9600, SavedSettings().BaudRate)
        End Using
    End Sub
End Class
