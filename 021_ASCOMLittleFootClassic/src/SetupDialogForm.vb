''' <summary>
''' Form for setting the driver properties.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Public Class SetupDialogForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent creates every control declared below. Any code added to this constructor
    ''' that reads or sets a control has to come after this call, or it finds a field that is still
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base Form is still disposed even if disposing the
        ' component container throws.
        Try
            ' disposing is False when this is reached from the finalizer, and other managed
            ' objects may already be finalized then, so the container is only touched on an
            ' explicit Dispose. The Nothing check covers a form whose container was never created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This has to stay in the Finally block and run unconditionally; skipping it leaves
            ' the form's own resources unreleased.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These fields are declared WithEvents so that Handles clauses elsewhere in this class bind to
    ''' them. Renaming a field breaks those clauses. Assigning a different control to a field moves
    ''' its handlers from the old control to the new one.
    ''' </summary>
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents btnFindHome As System.Windows.Forms.Button
    Friend WithEvents btnTracking As System.Windows.Forms.Button
    Friend WithEvents btnSetPark As System.Windows.Forms.Button
    Friend WithEvents btnPark As System.Windows.Forms.Button
    Friend WithEvents cbxUserLXFormat As System.Windows.Forms.CheckBox
    Friend WithEvents cbxUserFirmware As System.Windows.Forms.CheckBox
    Friend WithEvents cbxUserHardware As System.Windows.Forms.CheckBox
    Friend WithEvents rtnUser As System.Windows.Forms.RadioButton
    Friend WithEvents rtnPhoto As System.Windows.Forms.RadioButton
    Friend WithEvents rtnUniversal As System.Windows.Forms.RadioButton
    Friend WithEvents cbxComPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    ''' <summary>
    ''' NumericUpDown holds a Decimal kept between Minimum and Maximum. Setting Value in code to a
    ''' number outside that range throws ArgumentOutOfRangeException, so a value read from the board
    ''' must fit the designer range before it is shown here.
    ''' </summary>
    Friend WithEvents nudTimeZone As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudYearDate As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudMonthDate As System.Windows.Forms.NumericUpDown
    ''' <summary>
    ''' The day, month and year boxes are independent, so nothing here rejects a day past the end of
    ''' the month, such as day 31 with month 2. Any check on the combined date has to be made where
    ''' the date is built from these values.
    ''' </summary>
    Friend WithEvents nudDayDate As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label55 As System.Windows.Forms.Label
    Friend WithEvents Label56 As System.Windows.Forms.Label
    Friend WithEvents Label57 As System.Windows.Forms.Label
    ''' <summary>
    ''' Each time box limits only its own field, so a valid-looking time depends on the ranges set
    ''' on all three boxes together.
    ''' </summary>
    Friend WithEvents nudSecTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudMinTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudHourTime As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudElevation As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudSecLongitude As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudMinLongitude As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDegLongitude As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label48 As System.Windows.Forms.Label
    Friend WithEvents Label53 As System.Windows.Forms.Label
    Friend WithEvents Label54 As System.Windows.Forms.Label
    Friend WithEvents nudSecLatitude As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudMinLatitude As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDegLatitude As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnTimeSet As System.Windows.Forms.Button
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents btnPCTimeSet As System.Windows.Forms.Button
    Friend WithEvents cbxDayLightON As System.Windows.Forms.CheckBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cbxLongitude As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cbxLatitude As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents cbxUseLFFormat As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents nudDiameter As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudFocalLength As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudArea As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents rtnEast As System.Windows.Forms.RadioButton
    Friend WithEvents rtnWest As System.Windows.Forms.RadioButton
    Friend WithEvents rtnGermanPolar As System.Windows.Forms.RadioButton
    Friend WithEvents rtnPolar As System.Windows.Forms.RadioButton
    Friend WithEvents rtnAltAz As System.Windows.Forms.RadioButton
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents nudDecMotorAngle As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDecGear As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudDecWorm As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents nudRaMotorAngle As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRaGear As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRaWorm As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents rtnLunar As System.Windows.Forms.RadioButton
    Friend WithEvents rtnSolar As System.Windows.Forms.RadioButton
    Friend WithEvents rtnSidereal As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents labRate2x As System.Windows.Forms.Label
    Friend WithEvents cbxRate2x As System.Windows.Forms.ComboBox
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents labRateBacklash As System.Windows.Forms.Label
    Friend WithEvents cbxRateBacklash As System.Windows.Forms.ComboBox
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents labRateGoto As System.Windows.Forms.Label
    Friend WithEvents cbxRateGoto As System.Windows.Forms.ComboBox
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents labRate16x As System.Windows.Forms.Label
    Friend WithEvents cbxRate16x As System.Windows.Forms.ComboBox
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents labRate8x As System.Windows.Forms.Label
    Friend WithEvents cbxRate8x As System.Windows.Forms.ComboBox
    Friend WithEvents TabPage7 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox16 As System.Windows.Forms.GroupBox
    Friend WithEvents rtnFocuserType As System.Windows.Forms.RadioButton
    Friend WithEvents cbxFocuserHandBox As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents rtnFocuserAbsolute As System.Windows.Forms.RadioButton
    Friend WithEvents rtnFocuserRelative As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox13 As System.Windows.Forms.GroupBox
    Friend WithEvents nudFocuserPosition As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox14 As System.Windows.Forms.GroupBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents rtnFocuserBacklashOut As System.Windows.Forms.RadioButton
    Friend WithEvents nudFocuserMaxStep As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudFocuserBacklash As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents rtnFocuserBacklashIn As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox15 As System.Windows.Forms.GroupBox
    Friend WithEvents nudFocuserStepSpeed As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox12 As System.Windows.Forms.GroupBox
    Friend WithEvents rtnRoboAbsolute As System.Windows.Forms.RadioButton
    Friend WithEvents rtnRoboRelative As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox11 As System.Windows.Forms.GroupBox
    Friend WithEvents nudRoboPosition As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents rtnRoboBacklashOut As System.Windows.Forms.RadioButton
    Friend WithEvents rtnRoboBacklashIn As System.Windows.Forms.RadioButton
    Friend WithEvents nudRoboMaxStep As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRoboBacklash As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents nudRoboStepDegrees As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRoboStepSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRoboStepDelay As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRoboDutyCycle As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label51 As System.Windows.Forms.Label
    Friend WithEvents Label52 As System.Windows.Forms.Label
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents labTracking As System.Windows.Forms.Label
    Friend WithEvents cbxIsMoving As System.Windows.Forms.CheckBox
    Friend WithEvents cbxSlewing As System.Windows.Forms.CheckBox
    Friend WithEvents cbxSync As System.Windows.Forms.CheckBox
    Friend WithEvents cbxTracking As System.Windows.Forms.CheckBox
    Friend WithEvents cbxAtPark As System.Windows.Forms.CheckBox
    Friend WithEvents cbxAtHome As System.Windows.Forms.CheckBox
    Friend WithEvents cbxConnected As System.Windows.Forms.CheckBox
    Friend WithEvents btnRelaise1 As System.Windows.Forms.Button
    Friend WithEvents btnRelaise3 As System.Windows.Forms.Button
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSet As System.Windows.Forms.Button
    Friend WithEvents btnRelaise4 As System.Windows.Forms.Button
    Friend WithEvents btnRelaise2 As System.Windows.Forms.Button
    Friend WithEvents rtnRoboType As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread. Its handler can update the status check
    ''' boxes directly, but any slow serial read done inside it freezes the whole dialog for that
    ''' long.
    ''' </summary>
    Friend WithEvents timTicker As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label

    ' all these booleans are used to determine the connection status of the LFC.
    ' the computer may not connect right away to the hardware so this is used to 
    ' give the computer some time before timing out.  When the connection booleans
    ' turn true the calling function will continue.

    ' bolAllDriverConnect: is the complete LFC is connected to the computer via the right COM port.
    ' bolTelescopeConnect, bolTelescopePrefixConnect, bolFocuserConnect, bolFocuserPrefixConnect: are internal
    ' LFC board connection booleans.
    ' bolTelescopePrefixConnect have the telescope prefix been read so we know for sure this is the
    ' little foot board with the telescope attached, and if it isn't then we won't change the internal
    ' telescope information.
    ' bolFocuserPrefixConnect have the focuser prefix been read so we know for sure this is the
    ' little foot board with the Focuser attached, and if it isn't then we won't change the internal
    ' telescope information.
    Private bolAllDriverConnect As Boolean
    ''' <summary>
    ''' Boolean fields start as False, so until the board answers, every part of it is treated as
    ''' not connected.
    ''' </summary>
    Private bolTelescopeConnect As Boolean
    Private bolTelescopePrefixConnect As Boolean
    Private bolFocuserConnect As Boolean
    Private bolFocuserPrefixConnect As Boolean

    ' the local and universal time is handled differently that all the other information
    ' in the LF board.  the UTC is an object, when created it will read the local and universal time automatically
    ' while when the LF board is read from.  This is to prevent errors with
    ' date, the local time is what is stored in the LF board and what complicates the reading of the time.
    ' when changing the date or time on the board all other information is used to create the local and 
    ' UTC time information.  So, no if statement to see if the UTC or local time information is changed,
    ' only the memory if what was read is used.
    Private dblDateLocalSetup As Double   ' the date in donuble format for setting the date.
    ' bolTimeSet local variable used to see if the time was changed which indicates that the user wants to set the telescope time.
    Private bolTimeSet As Boolean ' is the setting time button pressed so we can write the local time to the LF board

    ' old camera type in for text changes if someone changes their camera type
    Private bolOldRoboType As Boolean

    ' bolTracking the temporary tracking enable/disable used by button changes
    ' only, when the tracking button is pressed during tracking we actually want
    ' to disable the tracing algorithm but we don't want to disable the Little Foot board
    ' completely in case the user will press the track button again and restart
    ' tracking.
    Private bolTracking As Boolean
End Class
