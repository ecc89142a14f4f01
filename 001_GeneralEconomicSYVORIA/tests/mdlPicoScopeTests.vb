''' <summary>
''' Checks that voltageMax maps indices 0 to 5 onto six voltage ranges and gives 0 outside them, and
''' that voltageFromShort scales a sample by the selected range.
''' </summary>
Public Class mdlPicoScopeTests

    <Fact>
    Public Sub VoltageMaxMapsTheSixRangesAndZeroOtherwise()
        Dim expected As Single() = {0.1F, 0.5F, 1, 2, 5, 10}
        For i As Integer = 0 To 5
            Assert.Equal(expected(i), voltageMax(i))
        Next
        Assert.Equal(0F, voltageMax(-1))
        Assert.Equal(0F, voltageMax(6))
    End Sub

    <Fact>
    Public Sub VoltageFromShortScalesBySelectedRange()
        ' VoltageLevelIndex is shared state, so the Finally block restores it even when an
        ' assertion fails.
        Dim saved As Integer = VoltageLevelIndex
        Try
            VoltageLevelIndex = 3
            ' Index 3 selects 2 V, so 16384 of 32767 expects about 1.0 V, checked to three
            ' decimals.
            Assert.Equal(1.0F, voltageFromShort(16384), 3)
            Assert.Equal(-2.0F, voltageFromShort(-32767), 5)
            VoltageLevelIndex = 5
            Assert.Equal(10.0F, voltageFromShort(32767), 5)
        Finally
            VoltageLevelIndex = saved
        End Try
    End Sub
End Class
