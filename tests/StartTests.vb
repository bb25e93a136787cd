<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    <Fact>
    Public Sub WindowKeepsItsScreenOnceShown()
        Using machine As New DOSMachine()
            machine.Show()
            Application.DoEvents()
            Assert.Equal(640, machine.Screen.Width)
            Assert.Equal(480, machine.Screen.Height)
        End Using
    End Sub
End Class
