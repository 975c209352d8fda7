Module modTest

    ''' <summary>
    ''' Test entry point; shows the setup dialog modally and returns when it closes.
    ''' </summary>
    Sub Main()
        ' Call this Main routine to automatically bring up a setup dialog form. This 
        ' should be called after "Debug.Start" in the Main routine in order to test 
        ' By launching this driver as a console app
        Dim frmTest As New SetupDialogForm

        frmTest.ShowDialog()
    End Sub

End Module
