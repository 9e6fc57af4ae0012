''' <summary>
''' Checks the Calculator plug-in end to end. Each test builds a run with the Runs module, passes it
''' through Grade as the host would, and asserts on the ResultContext that comes back. With the
''' run's thresholds (VKO up to 30, and Res1 and Res2 bands from 30 to 35), the tests pin down
''' several behaviours: Kminus and OKOminus wells with a Ct are contaminated, Kplus wells above a
''' limit fail, each sample is graded Positive, Controversial, Negative or Invalid, and a run with
''' no data gets its own status. Two tests call GetCon and ReStore directly on a new Calculator.
''' Each test has its own log writer because xUnit builds a fresh instance of the class for every
''' test.
''' </summary>
Public Class CalculatorTests

    ''' <summary>What the plug-in writes to My.Application.Log in this test.</summary>
    Private ReadOnly log As New IO.StringWriter

    ''' <summary>
    ''' Reaches the plug-in's My.Application through reflection, because MyProject and its
    ''' Application property are not public. It then replaces the log listeners before grading, so
    ''' entries land in this test's log, which OkominusWellWithACtIsContaminatedAndLogged reads.
    ''' </summary>
    Private Function Grade(context As CalculationContext) As ResultContext
        ' Under Mono the plug-in's log opens its file anew in every test and never closes it, so its
        ' listeners are swapped for one that writes to this test's log.
        Dim project = GetType(Calculator).Assembly.GetType("Calculator.My.MyProject")
        Dim application = project.GetProperty("Application", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
        ' Clearing first drops every listener already attached, so the StringWriter is the only
        ' one that receives entries.
        With DirectCast(application, ApplicationServices.ApplicationBase).Log.TraceSource.Listeners
            .Clear()
            .Add(New TextWriterTraceListener(log))
        End With
        Dim plugin As ICalculator = New Calculator()
        Return plugin.Calculate(context)
    End Function

    ''' <summary>
    ''' Throws KeyNotFoundException if the result has no grade under that name, and
    ''' InvalidCastException if the grade is a plain TestResult, so either one fails the test.
    ''' </summary>
    Private Shared Function Res(result As EndResult, name As String) As EnumTestResult
        Return DirectCast(result.TestResults(name), EnumTestResult)
    End Function

    ''' <summary>
    ''' Compares all four fields, so a grade with the right value but a stray error flag or message
    ''' still fails. Nothing for both messages is what Ok, Positive and Negative grades carry in
    ''' these tests.
    ''' </summary>
    Private Shared Sub AssertGrade(expected As String, isError As Boolean, message1 As String, message2 As String, actual As EnumTestResult)
        Assert.Equal(expected, actual.Result)
        Assert.Equal(isError, actual.IsError)
        Assert.Equal(message1, actual.ErrorMessage1)
        Assert.Equal(message2, actual.ErrorMessage2)
    End Sub

    <Fact>
    Public Sub GradesTheFilteredRunIntoTheResultContext()
        ' The filtered values pass every control and give one positive per sample. The unfiltered
        ' values placed on Source and Processed would contaminate Kminus and OKOminus (Ct 20) and
        ' fail Kplus (no Ct), so an Ok run shows that only FilteredMeasuredValues is graded.
        Dim context = Run({Well(Inf, Inf, Inf)}, {Well(25, 28, 29)}, {Well(Inf, Inf, Inf)}, Sample(26, 22, Inf), Sample(27, Inf, 24.5))
        Dim unfiltered = Run({Well(20, 20, 20)}, {Well(Inf, Inf, Inf)}, {Well(20, 20, 20)}, Sample(Inf, 33, 33), Sample(Inf, 33, 33))
        context.SourceMeasuredValues = unfiltered.SourceMeasuredValues
        context.ProcessedMeasuredValues = unfiltered.ProcessedMeasuredValues

        Dim result = Grade(context)

        Assert.Equal(E_RunStatus.Ok, result.RunStatus)
        ' Key order follows the order in which Runs.Run inserts the controls: Kminus, Kplus,
        ' OKOminus.
        Assert.Equal({"Kminus", "Kplus", "OKOminus"}, result.ReagentResults.Keys.ToArray())
        For Each wells In result.ReagentResults.Values
            Assert.Single(wells)
            AssertGrade("Ok", False, Nothing, Nothing, Res(wells(0), "Res1"))
            AssertGrade("Ok", False, Nothing, Nothing, Res(wells(0), "Res2"))
        Next
        ' Ct values are echoed per mix and channel as Double, infinite ones included.
        Assert.Equal(25.0, result.ReagentResults("Kplus")(0).AdditionalMixResults("Mix1").ChannelResults("Green").Results("Ct"))
        Assert.Equal(2, result.SamplesResults.Count)
        ' Sample 0 has Yellow 22, at or below CtMinRes1 30, so Res1 is Positive; its Orange is
        ' infinite, so Res2 is Negative. Sample 1 is the mirror case.
        Assert.Equal("Positive", Res(result.SamplesResults(0), "Res1").Result)
        Assert.Equal("Negative", Res(result.SamplesResults(0), "Res2").Result)
        Assert.Equal("Negative", Res(result.SamplesResults(1), "Res1").Result)
        Assert.Equal("Positive", Res(result.SamplesResults(1), "Res2").Result)
        Dim cts = result.SamplesResults(1).AdditionalMixResults("Mix1").ChannelResults
        Assert.Equal({27.0, Inf, 24.5}, {cts("Green").Results("Ct"), cts("Yellow").Results("Ct"), cts("Orange").Results("Ct")})
    End Sub

    <Fact>
    Public Sub RunWithoutAnyCtIsNoData()
        ' Every Ct is infinite, samples included, so the run has no data; the two messages come
        ' from NoDataErrorMessageEng and NoDataErrorMessageRus, and no result lists are filled.
        Dim result = Grade(Run({Well(Inf, Inf, Inf)}, {Well(Inf, Inf, Inf)}, {Well(Inf, Inf, Inf)}, Sample(Inf, Inf, Inf)))

        Assert.Equal(E_RunStatus.Error_NoData, result.RunStatus)
        Assert.Equal("No data", result.ErrorMessage1)
        Assert.Equal("Нет данных", result.ErrorMessage2)
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
    End Sub

    <Fact>
    Public Sub CtOfZeroIsDataForTheRunButNoCtForTheControlsThatArePresent()
        ' Run shares one MeasuredValues across source, processed and filtered, so setting Kplus to
        ' Nothing removes its wells from all three while the key stays, unlike OKOminus, which is
        ' absent. A Ct of 0 is expected to count as data yet not to contaminate Kminus.
        Dim context = Run({Well(0, 0, 0)}, Nothing, Nothing, Sample(Inf, Inf, Inf))
        context.FilteredMeasuredValues.ReagentValues("Kplus") = Nothing

        Dim result = Grade(context)

        Assert.Equal(E_RunStatus.Ok, result.RunStatus)
        Assert.Equal({"Kminus"}, result.ReagentResults.Keys.ToArray())
        AssertGrade("Ok", False, Nothing, Nothing, Res(result.ReagentResults("Kminus")(0), "Res1"))
    End Sub

    <Fact>
    Public Sub KminusWellWithACtIsContaminated()
        ' Well 0 has finite Ct in Yellow and in Green, the VKO. Each channel appears in the
        ' message as its binding name plus FailurePos, and the VKO as VkoNameEng plus FailurePos.
        ' Both tests are marked, even Res2, whose Orange channel is infinite.
        Dim result = Grade(Run({Well(31, 33, Inf), Well(Inf, Inf, Inf)}, Nothing, Nothing))

        Dim wells = result.ReagentResults("Kminus")
        AssertGrade("Error_Contamination", True, "(Yellow+, IC+)", "(Жёлтый+, ВКО+)", Res(wells(0), "Res1"))
        AssertGrade("Error_Contamination", True, "(Yellow+, IC+)", "(Жёлтый+, ВКО+)", Res(wells(0), "Res2"))
        AssertGrade("Ok", False, Nothing, Nothing, Res(wells(1), "Res2"))
    End Sub

    <Fact>
    Public Sub OkominusWellWithACtIsContaminatedAndLogged()
        Dim result = Grade(Run(Nothing, Nothing, {Well(Inf, Inf, 36), Well(Inf, Inf, Inf)}))

        Dim wells = result.ReagentResults("OKOminus")
        AssertGrade("Error_Contamination", True, "(Orange+)", "(Оранжевый+)", Res(wells(0), "Res1"))
        AssertGrade("Ok", False, Nothing, Nothing, Res(wells(1), "Res1"))
        ' TextWriterTraceListener writes the source, level and id before " : ", so the Select
        ' keeps only the message text. The last entry is expected to be empty.
        Dim entries = log.ToString().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(line) line.Substring(line.IndexOf(" : ") + 3))
        Assert.Contains("Orange+", entries)
        Assert.Equal("", entries.Last())
    End Sub

    <Fact>
    Public Sub KplusWellOutsideItsRangesFails()
        ' In well 0, Green 32 is above CtVKO 30 and Orange is infinite, so Res2 lists Orange- and
        ' IC-. Yellow 29 is below CtMinRes1 but is not expected in the message. In well 1, Green
        ' 30 and Yellow 35 sit exactly on their upper limits and pass.
        Dim result = Grade(Run(Nothing, {Well(32, 29, Inf), Well(30, 35, 30)}, Nothing))

        Dim wells = result.ReagentResults("Kplus")
        AssertGrade("Error_Failure", True, "(Orange-, IC-)", "(Оранжевый-, ВКО-)", Res(wells(0), "Res2"))
        AssertGrade("Ok", False, Nothing, Nothing, Res(wells(1), "Res1"))
    End Sub

    <Fact>
    Public Sub KplusChannelWithoutItsThresholdsIsNotFailed()
        Dim context = Run(Nothing, {Well(25, 40, 40)}, Nothing)
        ' Without CtMaxRes1, Yellow 40 has no limit to exceed, while Orange 40 is over CtMaxRes2
        ' 35. Res1's message therefore names Orange, a failed channel of the well rather than of
        ' Res1.
        context.SerieValues.Remove("CtMaxRes1")

        Dim result = Grade(context)

        AssertGrade("Error_Failure", True, "(Orange-)", "(Оранжевый-)", Res(result.ReagentResults("Kplus")(0), "Res1"))
    End Sub

    <Fact>
    Public Sub SamplesAreGradedPerGroup()
        ' Removing the Ct key, rather than setting it to infinity, tests a missing value: with no
        ' Yellow Ct, Res1 is Negative, and with no Green Ct, the VKO counts as failed.
        Dim noResCt = Sample(25, 22, 22)
        noResCt.Points("Mix1").Channels("Yellow").Values.Remove("Ct")
        Dim noVkoCt = Sample(25, 33, Inf)
        noVkoCt.Points("Mix1").Channels("Green").Values.Remove("Ct")
        ' A Ct up to 30 is Positive, above 30 up to 35 is Controversial with the reorder comment,
        ' and above 35 or infinite is Negative. A failed VKO with no Positive group makes the
        ' sample Invalid.
        Dim result = Grade(Run(Nothing, Nothing, Nothing, Sample(25, 22, 32), Sample(25, 40, Inf), Sample(Inf, 33, Inf), Sample(25, 33, Inf), noResCt, noVkoCt))

        Dim samples = result.SamplesResults
        AssertGrade("Positive", False, Nothing, Nothing, Res(samples(0), "Res1"))
        AssertGrade("Controversial", True, "Take the sample again", "Перевзять пробу", Res(samples(0), "Res2"))
        AssertGrade("Negative", False, Nothing, Nothing, Res(samples(1), "Res1"))
        AssertGrade("Negative", False, Nothing, Nothing, Res(samples(1), "Res2"))
        AssertGrade("Invalid", True, "IC failed", "ВКО не прошёл", Res(samples(2), "Res1"))
        AssertGrade("Invalid", True, "IC failed", "ВКО не прошёл", Res(samples(2), "Res2"))
        AssertGrade("Controversial", True, "Take the sample again", "Перевзять пробу", Res(samples(3), "Res1"))
        AssertGrade("Negative", False, Nothing, Nothing, Res(samples(4), "Res1"))
        AssertGrade("Invalid", True, "IC failed", "ВКО не прошёл", Res(samples(5), "Res1"))
    End Sub

    <Fact>
    Public Sub SampleGradesAtTheBandEdges()
        ' Yellow 30 equals CtMinRes1 and is still Positive, and Orange 35 equals CtMaxRes2 and is
        ' still Controversial. In sample 1, Green 30 equals CtVKO and passes, so 35.5 and 36 give
        ' Negative rather than Invalid.
        Dim result = Grade(Run(Nothing, Nothing, Nothing, Sample(29, 30, 35), Sample(30, 35.5, 36)))

        Dim samples = result.SamplesResults
        Assert.Equal("Positive", Res(samples(0), "Res1").Result)
        Assert.Equal("Controversial", Res(samples(0), "Res2").Result)
        Assert.Equal("Negative", Res(samples(1), "Res1").Result)
        Assert.Equal("Negative", Res(samples(1), "Res2").Result)
    End Sub

    <Fact>
    Public Sub FailedVkoKeepsTheGradesWhenAGroupIsPositive()
        ' Green 31 exceeds CtVKO 30, but Yellow 25 is Positive, so the grades stand instead of
        ' turning Invalid.
        Dim result = Grade(Run(Nothing, Nothing, Nothing, Sample(31, 25, 33)))

        AssertGrade("Positive", False, Nothing, Nothing, Res(result.SamplesResults(0), "Res1"))
        AssertGrade("Controversial", True, "Take the sample again", "Перевзять пробу", Res(result.SamplesResults(0), "Res2"))
    End Sub

    <Fact>
    Public Sub GetConReadsTheThresholdNamedForTheChannel()
        ' Green is the VKO channel, so GetCon reads the field named by the last argument. Orange
        ' detects Res2, so it reads the prefix plus that test's name, CtMaxRes2.
        Dim serie As New Calculator.SerieData With {.CtVKO = 31, .CtMaxRes2 = 36}

        Assert.Equal(31.0, New Calculator().GetCon(New Calculator.ChannelData With {.Info = Info("Green")}, serie, "CtMax", "CtVKO"))
        Assert.Equal(36.0, New Calculator().GetCon(New Calculator.ChannelData With {.Info = Info("Orange")}, serie, "CtMax", "CtVKO"))
    End Sub

    <Fact>
    Public Sub ReStoreCopiesRes1IntoRes2()
        Dim result As New Calculator.EndResultData
        result.Res1.Result = Calculator.Res1AvailableValues.Controversial
        result.Res1.IsError = True
        result.Res1.ErrorMessage1 = "Take the sample again"
        result.Res1.ErrorMessage2 = "Перевзять пробу"

        ' ReStore carries the grade across by member name, from Controversial to Controversial,
        ' along with the error flag and both messages.
        Call New Calculator().ReStore(result)

        Assert.Equal(Calculator.Res2AvailableValues.Controversial, result.Res2.Result)
        Assert.True(result.Res2.IsError)
        Assert.Equal("Take the sample again", result.Res2.ErrorMessage1)
        Assert.Equal("Перевзять пробу", result.Res2.ErrorMessage2)
    End Sub
End Class
