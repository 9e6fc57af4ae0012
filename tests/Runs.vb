''' <summary>
''' Builds runs as the host hands them in: Mix1 with Green as the VKO channel, Yellow detecting
''' Res1 and Orange detecting Res2, and the same wells in the source, processed and filtered values.
''' </summary>
Module Runs
    ''' <summary>
    ''' An infinite Ct marks a channel with no Ct; the tests expect it to count as neither data nor
    ''' signal.
    ''' </summary>
    Public Const Inf As Double = Double.PositiveInfinity

    Function Serie() As Dictionary(Of String, Object)
        ' The tests' numbers rest on these series values: the VKO passes up to 30, and each test
        ' is Positive up to 30 and Controversial up to 35. FailurePos and FailureNeg are the marks
        ' written after channel names in the messages.
        Return New Dictionary(Of String, Object) From {
            {"CtVKO", 30.0}, {"CtMinRes1", 30.0}, {"CtMaxRes1", 35.0}, {"CtMinRes2", 30.0}, {"CtMaxRes2", 35.0},
            {"FailurePos", "+"}, {"FailureNeg", "-"}, {"VkoNameEng", "IC"}, {"VkoNameRus", "ВКО"},
            {"NoDataErrorMessageEng", "No data"}, {"NoDataErrorMessageRus", "Нет данных"},
            {"SampleReorderCommentEng", "Take the sample again"}, {"SampleReorderCommentRus", "Перевзять пробу"},
            {"SampleVKOCommentEng", "IC failed"}, {"SampleVKOCommentRus", "ВКО не прошёл"}}
    End Function

    Function Info(colour As String) As ChannelInfo
        Select Case colour
            Case "Green" : Return New ChannelInfo With {.Name = colour, .IsVko = True}
            Case "Yellow" : Return New ChannelInfo With {.Name = colour, .TestDetecting = "Res1", .ChannelBinding1 = "Yellow", .ChannelBinding2 = "Жёлтый"}
            ' Any colour other than Green or Yellow gets Orange's Res2 bindings, whatever its
            ' name.
            Case Else : Return New ChannelInfo With {.Name = colour, .TestDetecting = "Res2", .ChannelBinding1 = "Orange", .ChannelBinding2 = "Оранжевый"}
        End Select
    End Function

    Function Well(green As Double, yellow As Double, orange As Double) As Measurement
        Return Fill(New Measurement, green, yellow, orange)
    End Function

    Function Sample(green As Double, yellow As Double, orange As Double) As SampleMeasurement
        Dim measure = Fill(New SampleMeasurement, green, yellow, orange)
        ' Sex stays at its default, NotDetermined.
        measure.Age = 34
        measure.Biomaterial = "Swab"
        Return measure
    End Function

    Private Function Fill(Of T As Measurement)(measure As T, green As Double, yellow As Double, orange As Double) As T
        Dim point As New MeasurementPoint
        ' Only the Ct differs between channels; the threshold and curve are the same, and each
        ' channel gets its own array.
        For Each ct In New Dictionary(Of String, Double) From {{"Orange", orange}, {"Yellow", yellow}, {"Green", green}}
            Dim channel As New MeasurementChannel
            channel.Values("Ct") = ct.Value
            channel.Values("Threashold") = 0.2
            channel.Values("FluorescenceValues") = New Double() {0.01, 0.4, 0.9}
            point.Channels(ct.Key) = channel
        Next
        measure.Points("Mix1") = point
        Return measure
    End Function

    ''' <summary>Control wells left Nothing are not in the run.</summary>
    Function Run(kminus As Measurement(), kplus As Measurement(), okominus As Measurement(), ParamArray samples As SampleMeasurement()) As CalculationContext
        Dim values As New MeasuredValues
        ' A Nothing array leaves the key out entirely, which differs from a key holding Nothing.
        If kminus IsNot Nothing Then values.ReagentValues("Kminus") = kminus.ToList()
        If kplus IsNot Nothing Then values.ReagentValues("Kplus") = kplus.ToList()
        If okominus IsNot Nothing Then values.ReagentValues("OKOminus") = okominus.ToList()
        ' With no samples passed, ParamArray gives an empty array and the run has no samples.
        values.Samples.AddRange(samples)
        ' All three MeasuredValues are one object, so a change to one shows in the others; tests
        ' that need them to differ assign new objects.
        Dim context As New CalculationContext With {.SerieValues = Serie(),
            .SourceMeasuredValues = values, .ProcessedMeasuredValues = values, .FilteredMeasuredValues = values}
        context.ChannelsInfo("Mix1") = New Dictionary(Of String, ChannelInfo)
        For Each colour In {"Green", "Yellow", "Orange"}
            context.ChannelsInfo("Mix1")(colour) = Info(colour)
        Next
        Return context
    End Function
End Module
