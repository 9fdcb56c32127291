''' <summary>
''' Checks that Input returns the value Output last wrote, kept separately for each address.
''' </summary>
Public Class ParallelPortTests

    <Fact>
    Public Sub InputGivesBackWhatOutputWroteToEachAddress()
        ParallelPort.Output(&H378, &H5A)
        ParallelPort.Output(&H379, &HA5)
        Assert.Equal(&H5A, ParallelPort.Input(&H378))
        Assert.Equal(&HA5, ParallelPort.Input(&H379))
    End Sub

End Class
