Public NotInheritable Class LinearPredictor
    Private NumTaps As Byte
    Private Const Npts As Integer = 7
    Public SampleCount As Integer
    Private Weights As Double()
    Private Channels As Frame()

    Public Sub Initialize()
        ' An 8-tap moving average: eight equal weights.
        NumTaps = 8
        Weights = Enumerable.Repeat(1.0 / NumTaps, NumTaps).ToArray()
        ' Indices 0 to 2 get no Samples array.
        ReDim Channels(16)

        'Set Initial Values for Detector
        For j As Integer = 3 To 16
            With Channels(j)
                ReDim .Samples(Npts)
            End With
        Next
        For j As Integer = 3 To 16
            For i As Integer = 0 To NumTaps - 1
                Channels(j).Samples(i) = 1
            Next
            Channels(j).Position = 0
        Next
    End Sub

    Public Sub ProcessSamples(ByRef data As System.Array)
        ' The cap keeps the counter below Integer's 2,147,483,647 limit, so it never overflows on
        ' long runs.
        If SampleCount < 2000000000 Then SampleCount += 1    'Keeps track of the acquisition count.
        For j As Integer = 3 To 16 ''Loops through channels 3 to 16
            Call PutValIntoArray(CDbl(data(j)), j)
            ' The first two acquisitions pass through unfiltered.
            If SampleCount > 2 Then 'If SampleCount>2 write the filtered value for this channel
                data(j) = GetFilteredValue(j)
            End If
        Next
    End Sub
    Private Sub PutValIntoArray(ByVal Val As Double, ByVal chan As Integer)
        Channels(chan).Samples(Channels(chan).Position) = Val 'Puts the Val into the Struct array for this channel
        Channels(chan).Position += 1 'This controls cycling through the detector array
        ' Position runs 0 to Npts inclusive, matching the Npts+1 slots from ReDim.
        If Channels(chan).Position > Npts Then Channels(chan).Position = 0
    End Sub
    Private Function GetFilteredValue(ByVal chan As Integer) As Single
        Dim sum As Double
        ' Position is the next slot to write, so stepping back before each read pairs tap 0 with
        ' the newest stored value.
        Dim k As Integer = Channels(chan).Position
        For i As Integer = 0 To NumTaps - 1
            If k <> 0 Then k -= 1 Else k = NumTaps - 1
            sum += Channels(chan).Samples(k) * Weights(i)
        Next
        Return CSng(sum) 'Return value needs to be a float
    End Function
    Public Structure Frame
        Public Samples() As Double
        Public Position As Integer
    End Structure
End Class
