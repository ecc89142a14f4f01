''' <summary>
''' Maps a range index to full-scale volts and converts raw Short samples to volts;
''' VoltageLevelIndex, default 3 (2 V), also divides the demo samples.
''' </summary>
Module mdlPicoScope

    Public timebase As Integer
    Public VoltageLevelIndex As Integer = 3
    ''' <summary>
    ''' Indexes 0 to 5 give 0.1, 0.5, 1, 2, 5 and 10; any other index leaves val at 0.
    ''' </summary>
    Public Function voltageMax(ByVal voltLevel As Integer) As Single
        Dim val As Single
        If voltLevel = 0 Then
            val = 0.1
        ElseIf voltLevel = 1 Then
            val = 0.5
        ElseIf voltLevel = 2 Then
            val = 1
        ElseIf voltLevel = 3 Then
            val = 2
        ElseIf voltLevel = 4 Then
            val = 5
        ElseIf voltLevel = 5 Then
            val = 10
        End If

        Return val
    End Function

    ''' <summary>
    ''' Index 3 with 16384 gives 2 × 16384 / 32767, about 1.0 V.
    ''' </summary>
    Public Function voltageFromShort(ByVal shortval As Short) As Single
        Return voltageMax(VoltageLevelIndex) * shortval / Short.MaxValue
    End Function
End Module
