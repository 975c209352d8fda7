Imports System.Threading
Imports ASCOM.Sytedor
Imports Xunit

' The control pad's jobs, on the one pad that the driver opened (PadFixture).
Public Class PadTests
    Implements IClassFixture(Of PadFixture)

    ''' <summary>
    ''' One fixture serves every test, and its drive keeps the last test's position, so each test
    ''' sets its starting point with StartAt.
    ''' </summary>
    Private ReadOnly m As PadFixture
    Private ReadOnly pad As FormMain

    Public Sub New(ByVal fixture As PadFixture)
        m = fixture
        ' Answer is reset here because tests set it to "No", and a failed test could otherwise
        ' leave "No" for the next one.
        m.Answer = "Yes"
        pad = m.Pad
    End Sub

    <Fact>
    Public Sub ConnectingOpensThePadOnThePortAndItCannotBeClosed()
        Assert.Equal(m.Port, pad.SerialPort1.PortName)
        Assert.True(m.Read(Function() pad.SerialPort1.IsOpen))
        Assert.Equal(2000000, pad.SerialPort1.BaudRate)
        ' The pad opens at its narrow width, the width frmWidth returns.
        Assert.Equal(CInt(m.Read(Function() pad.frmWidth())), m.Read(Function() pad.Width))
        ' The pad refuses Close: afterwards it is neither disposed nor hidden.
        m.OnPad(Sub() pad.Close())
        Assert.False(pad.IsDisposed)
        Assert.True(m.Read(Function() pad.Visible))
        ' WaitFor retries every 100 ms for up to 10 s, since the connected layout may appear only
        ' after the pad has talked to the drive.
        m.WaitFor(Function() m.Read(Function() pad.btnHome.Visible AndAlso Not pad.lbNC.Visible), "connected layout")
    End Sub

    <Fact>
    Public Sub PollsTheDriveIntoTheDriverAsItMovesAndHalts()
        m.StartAt(1000)
        Assert.Equal(21.5, m.Driver.Temperature)
        Assert.Equal(45.0, Focuser.readHum)
        ' From 1000 to 4000 is 3000 steps, about 1.5 s at the drive's 2000 steps a second, so
        ' Settled has to wait out the move.
        m.Driver.Move(4000)
        m.WaitFor(Function() m.Driver.IsMoving, "moving")
        Assert.Equal(4000, m.Settled())
        Assert.Equal(4000, m.Driver.Position)
        m.WaitFor(Function() m.Read(Function() pad.lbPosition.Text) = "Pos  4000", "position shown")
        Assert.Equal("Temp 21.50", m.Read(Function() pad.lbTemp.Text))
        Assert.Equal("Hum  45.00", m.Read(Function() pad.lbHum.Text))

        ' After 0.5 s the drive has gone about 1000 steps towards 12000, so Halt leaves it
        ' strictly between start and target.
        m.Driver.Move(12000)
        Thread.Sleep(500)
        m.Driver.Halt()
        Assert.InRange(m.Settled(), 4001, 11999)
        Assert.Throws(Of OverflowException)(Sub() m.Driver.Move(-5))      ' the pad's targets are unsigned
        ' A second Focuser that was never connected refuses to move, even while the shared one is
        ' connected.
        Assert.Throws(Of ASCOM.NotConnectedException)(Sub() Call New Focuser().Move(100))
    End Sub

    <Fact>
    Public Sub HomesAbortsFocusesWhileHeldAndSleeps()
        m.StartAt(2000)
        ' Declining the box means the homing command is never sent to the drive.
        m.Answer = "No"
        m.Click(pad.btnHome)
        Assert.StartsWith("Start Find Home?", m.LastBox)
        Assert.Equal(0, m.Sent(":H#"))
        m.Answer = "Yes"
        m.Click(pad.btnHome)
        Assert.Equal(0, m.Settled())

        Dim press As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)
        m.Raise(pad.btnF_Plus, "MouseDown", press)
        ' Holding the button for 0.5 s moves about 1000 steps at 2000 steps a second; the range
        ' allows for timing.
        Thread.Sleep(500)
        m.Raise(pad.btnF_Plus, "MouseUp", press)
        Dim out As Integer = m.Settled()
        Assert.InRange(out, 500, 3000)
        m.Raise(pad.btnFNeg, "MouseDown", press)
        ' Holding for 1 s moves back about 2000 steps, so the result lies between 1000 and 4000
        ' below out.
        Thread.Sleep(1000)
        m.Raise(pad.btnFNeg, "MouseUp", press)
        Assert.InRange(m.Settled(), out - 4000, out - 1000)

        m.StartAt(0)
        m.Driver.Move(20000)
        Thread.Sleep(500)
        ' Abort after about 1000 of the 20000 steps stops the drive between start and target.
        m.Click(pad.btnAbort)
        Assert.InRange(m.Settled(), 1, 19999)

        ' The SLEEP box is hidden: set as its user would set it.
        m.OnPad(Sub() pad.ckSleep.Checked = True)
        ' Checking and then unchecking the box sends each of the two sleep commands exactly once.
        m.OnPad(Sub() pad.ckSleep.Checked = False)
        m.WaitFor(Function() m.Sent(":D0#") = 1 AndAlso m.Sent(":D1#") = 1, "sleep on and off")
    End Sub

    <Fact>
    Public Sub MovesJogsSetsThePositionAndGoesToTheUserPosition()
        m.StartAt(1500)
        ' "25OO" ends in letters, so the pad rejects it before asking to confirm.
        m.OnPad(Sub() pad.tbMoveToPos.Text = "25OO")
        m.Click(pad.btnMove)
        Assert.Equal("Move setting must be numeric.", m.LastBox)
        m.OnPad(Sub() pad.tbMoveToPos.Text = "2500")
        m.Answer = "No"
        m.Click(pad.btnMove)
        Assert.Equal("Move to 2500 ?", m.LastBox)
        m.Answer = "Yes"
        m.Click(pad.btnMove)
        Assert.Equal(2500, m.Settled())
        m.OnPad(Sub() pad.tbMoveToPos.Text = "1800")
        ' Enter in the box triggers a move just as the Move button does, and non-numeric text gets
        ' the same check.
        m.Raise(pad.tbMoveToPos, "KeyDown", New KeyEventArgs(Keys.Enter))
        Assert.Equal(1800, m.Settled())
        m.OnPad(Sub() pad.tbMoveToPos.Text = "18OO")
        m.Raise(pad.tbMoveToPos, "KeyDown", New KeyEventArgs(Keys.Enter))
        Assert.Equal("Move setting must be numeric.", m.LastBox)

        ' Jogs add or subtract the jog size: 1800 + 150 = 1950, then 1950 - 150 - 150 = 1650; the
        ' Settled between the two minus jogs lets the first finish before the second starts.
        m.OnPad(Sub() pad.tbJog.Text = "150")
        m.Click(pad.btnJogP)
        Assert.Equal(1950, m.Settled())
        m.Click(pad.btnJogN)
        m.Settled()
        m.Click(pad.btnJogN)
        Assert.Equal(1650, m.Settled())
        m.OnPad(Sub() pad.tbJog.Text = "ten")
        m.Click(pad.btnJogP)
        Assert.Equal("Jog setting must be numeric.", m.LastBox)

        ' With Answer "Yes" the drive takes 9200 as its current position without moving.
        m.OnPad(Sub() pad.tbSetPos.Text = "9200")
        m.Click(pad.btnSetPos)
        Assert.Equal("Set current position as 9200 ?", m.LastBox)
        m.WaitFor(Function() m.Driver.Position = 9200, "position set")

        Assert.Equal("10000", m.Read(Function() pad.btnShowUserDefPos.Text))      ' My.Settings.UserDefPos
        ' The button moves to the user position shown on it, after confirming.
        m.Click(pad.btnShowUserDefPos)
        Assert.Equal("Move to 10000 ?", m.LastBox)
        Assert.Equal(10000, m.Settled())
    End Sub

    <Fact>
    Public Sub AdvanceSetsAndClearsTheLimitsThatHoldMoves()
        Dim narrow As Integer = m.Read(Function() pad.Width)
        m.OnPad(Sub() pad.CheckBox1.Checked = True)
        ' Checking the box widens the pad by one limit button plus twice the picture box's left
        ' margin.
        Assert.Equal(narrow + pad.btnLimitN.Width + 2 * pad.PictureBox2.Left, m.Read(Function() pad.Width))

        m.StartAt(3000)
        m.Click(pad.btnLimitP)
        ' Setting the + limit at 3000 leaves the − limit at its cleared value, -999999.
        Assert.Equal("System Limits are: 3000, and -999999", m.LastBox)
        m.StartAt(2000)
        m.Click(pad.btnLimitN)
        m.WaitFor(Function() m.Read(Function() pad.lbLimitP.Text & " " & pad.lbLimitN.Text) = "3000 2000", "limits shown")
        ' With limits at 3000 and 2000 the drive stops at the nearer limit: 9000 ends at 3000 and
        ' 0 ends at 2000.
        m.Driver.Move(9000)
        Assert.Equal(3000, m.Settled())
        m.Driver.Move(0)
        Assert.Equal(2000, m.Settled())

        m.Answer = "No"
        ' "No" keeps the + limit at 3000; resetting the − limit with "Yes" lets the move reach 0.
        m.Click(pad.btnLimitResetP)
        Assert.Equal("Clear Positive Limit Position?", m.LastBox)
        m.Answer = "Yes"
        m.Click(pad.btnLimitResetN)
        m.Driver.Move(0)
        Assert.Equal(0, m.Settled())
        Assert.Equal("3000 -999999", m.Read(Function() pad.lbLimitP.Text & " " & pad.lbLimitN.Text))
        m.Click(pad.btnLimitResetP)
        m.WaitFor(Function() m.Read(Function() pad.lbLimitP.Text) = "999999", "+ limit cleared")
        ' Unchecking hides the limit controls and restores the narrow width.
        m.OnPad(Sub() pad.CheckBox1.Checked = False)
        Assert.Equal(narrow, m.Read(Function() pad.Width))
    End Sub

    <Fact>
    Public Sub APadOnAMissingPortShowsItIsNotConnected()
        ' The new pad picks up Focuser.comPort while it is created and shown; the shared value is
        ' put back right after, so later tests still see the fixture's port.
        Dim other As FormMain = Nothing
        Dim was As String = Focuser.comPort
        Focuser.comPort = m.Port & "-none"
        ' Creating the form on the pad's thread gives its controls that thread, which Read and
        ' OnPad invoke through.
        m.OnPad(Sub()
                    other = New FormMain()
                    other.Show()
                End Sub)
        Focuser.comPort = was
        Try
            m.WaitFor(Function() m.Read(Function() other.lbNC.Text).Contains("is Not Connected."), "not-connected layout")
            Assert.False(m.Read(Function() other.SerialPort1.IsOpen))
            Assert.False(m.Read(Function() other.btnHome.Visible OrElse other.tbMoveToPos.Visible))
            m.OnPad(Sub() other.mMoveTo(100))          ' dropped while the port is closed
        Finally
            ' Disposing in Finally removes the extra form from the pad's thread even when an
            ' assertion fails.
            m.OnPad(Sub() other.Dispose())
        End Try
    End Sub
End Class
