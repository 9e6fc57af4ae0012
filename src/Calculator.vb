' Grades one run of measurements into per-well verdicts for two tests, Res1 and Res2. Calculate
' copies the series settings into SerieData and copies the source, processed and filtered
' measurements into three RunResultsData trees. Each tree is keyed by mix Mix1 and by the colours
' Orange, Yellow and Green. Calculate then calls ExecuteCalculate and maps the returned
' EndResultsData back into a ResultContext, with each verdict as a string. ExecuteCalculate works
' from the filtered tree: it checks that the run holds any Ct, then screens the Kminus, OKOminus
' and Kplus reagent wells, then grades each sample against series Ct limits that it reads by name
' through CallByName.
Imports CalculationLib

''' <summary>
''' The nested types declared at the end carry data between the three stages of Calculate: copies of
''' the input (RunResultsData), verdicts (EndResultsData) and the settings record SerieData.
''' </summary>
Public Class Calculator
    Implements ICalculator

    ''' <summary>
    ''' Runs in three stages that must stay in this order: copy the inputs, grade them, then map the
    ''' results. The context must provide SerieValues, ChannelsInfo and the three measured-value
    ''' sets with non-null ReagentValues and Samples, because those are dereferenced without checks.
    ''' ExecuteCalculate reads every copied channel through its Info, so each Mix1 channel present
    ''' in the measurements needs a ChannelsInfo entry. When the run has no Ct at all, the returned
    ''' context carries only RunStatus Error_NoData and the two no-data messages, and nothing is
    ''' added to ReagentResults or SamplesResults.
    ''' </summary>
    Public Function Calculate(ByVal context As CalculationContext) As ResultContext Implements ICalculator.Calculate
        ' Each setting is optional. A missing key leaves the field at its type default: 0 for the
        ' Double limits and Nothing for the strings. For example, without CtVKO the VKO threshold
        ' is 0. Any real VKO Ct, such as 25, then exceeds it. That fails every Kplus well whose
        ' VKO channel has a Ct, and it sets the VKO error flag on every sample that has a VKO
        ' channel.
        Dim SerieValues As New SerieData
        If (context.SerieValues.ContainsKey("CtVKO")) Then SerieValues.CtVKO = context.SerieValues("CtVKO")
        If (context.SerieValues.ContainsKey("SampleReorderCommentEng")) Then SerieValues.SampleReorderCommentEng = context.SerieValues("SampleReorderCommentEng")
        If (context.SerieValues.ContainsKey("NoDataErrorMessageRus")) Then SerieValues.NoDataErrorMessageRus = context.SerieValues("NoDataErrorMessageRus")
        ' ExecuteCalculate never names the four limit fields CtMinRes1, CtMaxRes1, CtMinRes2 and
        ' CtMaxRes2 directly. GetIntervalPoint builds the member name from a prefix and the
        ' channel's TestDetecting, for example "CtMin" + "Res1", and fetches it with CallByName.
        ' Renaming a field or one of these keys breaks that lookup for the matching test.
        If (context.SerieValues.ContainsKey("CtMinRes1")) Then SerieValues.CtMinRes1 = context.SerieValues("CtMinRes1")
        If (context.SerieValues.ContainsKey("NoDataErrorMessageEng")) Then SerieValues.NoDataErrorMessageEng = context.SerieValues("NoDataErrorMessageEng")
        If (context.SerieValues.ContainsKey("VkoNameRus")) Then SerieValues.VkoNameRus = context.SerieValues("VkoNameRus")
        If (context.SerieValues.ContainsKey("VkoNameEng")) Then SerieValues.VkoNameEng = context.SerieValues("VkoNameEng")
        If (context.SerieValues.ContainsKey("SampleReorderCommentRus")) Then SerieValues.SampleReorderCommentRus = context.SerieValues("SampleReorderCommentRus")
        If (context.SerieValues.ContainsKey("BminusVKOCommentEng")) Then SerieValues.BminusVKOCommentEng = context.SerieValues("BminusVKOCommentEng")
        If (context.SerieValues.ContainsKey("BminusVKOCommentRus")) Then SerieValues.BminusVKOCommentRus = context.SerieValues("BminusVKOCommentRus")
        If (context.SerieValues.ContainsKey("SampleVKOCommentRus")) Then SerieValues.SampleVKOCommentRus = context.SerieValues("SampleVKOCommentRus")
        If (context.SerieValues.ContainsKey("SampleVKOCommentEng")) Then SerieValues.SampleVKOCommentEng = context.SerieValues("SampleVKOCommentEng")
        If (context.SerieValues.ContainsKey("UseControlBplus")) Then SerieValues.UseControlBplus = context.SerieValues("UseControlBplus")
        ' FailurePos is appended after each offending channel or VKO name in the rejection texts
        ' of Kminus and OKOminus wells. FailureNeg plays the same role for Kplus wells.
        If (context.SerieValues.ContainsKey("FailureNeg")) Then SerieValues.FailureNeg = context.SerieValues("FailureNeg")
        If (context.SerieValues.ContainsKey("FailurePos")) Then SerieValues.FailurePos = context.SerieValues("FailurePos")
        If (context.SerieValues.ContainsKey("CtMaxRes2")) Then SerieValues.CtMaxRes2 = context.SerieValues("CtMaxRes2")
        If (context.SerieValues.ContainsKey("CtMinRes2")) Then SerieValues.CtMinRes2 = context.SerieValues("CtMinRes2")
        If (context.SerieValues.ContainsKey("CtMaxRes1")) Then SerieValues.CtMaxRes1 = context.SerieValues("CtMaxRes1")
        '*****************************************************************************
        '
        'SrcRunResults - source results
        '
        '***************************************************************************** 
        Dim SrcRunResults As New RunResultsData
        ' A reagent array is created only when the key exists, the list is not Nothing and it has
        ' at least one entry. Otherwise the array stays Nothing, and both ExecuteCalculate and the
        ' result mapping read that as "this control is absent" and skip it. The upper bound Count
        ' - 1 gives exactly Count slots: for example, 3 measurements give indexes 0 to 2, which i
        ' fills in enumeration order.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("Kminus")) Then
            If (Not context.SourceMeasuredValues.ReagentValues("Kminus") Is Nothing) AndAlso context.SourceMeasuredValues.ReagentValues("Kminus").Count > 0 Then
                SrcRunResults.Reagents.Kminus = New MeasureData(context.SourceMeasuredValues.ReagentValues("Kminus").Count - 1) {}
                Dim i As Integer = 0
                For Each Measure In context.SourceMeasuredValues.ReagentValues("Kminus")
                    Dim PointDict As New Dictionary(Of String, PointData)
                    ' Only mix Mix1 is copied; any other mix key in the measurement is ignored. If
                    ' Mix1 is missing, PointDict stays empty and the well still gets a
                    ' MeasureData, one with no points. ExecuteCalculate then finds no channels in
                    ' it, so a reagent well of this kind is reported Ok and a sample keeps the
                    ' values CreateEndResult gave it.
                    If (Measure.Points.ContainsKey("Mix1")) Then
                        Dim ChannDict As New Dictionary(Of String, ChannelData)
                        If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                            Dim C1 As New ChannelData
                            ' Channel metadata comes from ChannelsInfo, keyed first by mix and
                            ' then by colour. When either level is missing, Info stays Nothing but
                            ' the channel is still added. ExecuteCalculate reads C.Info.IsVko for
                            ' every channel it meets, so the caller has to supply info for each
                            ' mix and colour present.
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                            End If
                            ' Each value is copied only if present. A channel without a Ct key
                            ' keeps Ct = 0. InfinityCheck treats 0 like no Ct, while
                            ' CheckCtForNotNull counts 0 as real data because it only rejects
                            ' positive infinity. FluorescenceValues and Threashold are carried
                            ' along, but the grading reads only Ct and Info.
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                            ' The dictionary key is the colour name. CreateEndResult later looks
                            ' up result slots by C.Info.Name instead, so Info.Name, not this key,
                            ' must be one of Green, Orange or Yellow.
                            ChannDict.Add("Orange", C1)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim C2 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                            End If
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                            ChannDict.Add("Yellow", C2)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim C3 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                            End If
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                            ChannDict.Add("Green", C3)
                        End If
                        ' PointData keeps this same dictionary as its All collection and also
                        ' exposes the three colours as fields. MixName is set after construction
                        ' because CreateEndResult uses it, not the PointDict key, to find the
                        ' result mix.
                        Dim P1 As New PointData(ChannDict)
                        P1.MixName = "Mix1"
                        PointDict.Add("Mix1", P1)
                    End If
                    ' Index i advances once per enumerated measurement. Slot i of the copy
                    ' therefore matches the i-th input well and, through ExecuteCalculate, the
                    ' i-th verdict for this reagent.
                    SrcRunResults.Reagents.Kminus(i) = New MeasureData(PointDict)
                    i += 1
                Next
            End If
        End If
        ' Kplus wells are copied with the same shape and the same optional-value rules as Kminus.
        ' The two only part ways in ExecuteCalculate, where a Kplus channel must show a Ct within
        ' the limits to pass.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("Kplus")) Then
            If (Not context.SourceMeasuredValues.ReagentValues("Kplus") Is Nothing) AndAlso context.SourceMeasuredValues.ReagentValues("Kplus").Count > 0 Then
                SrcRunResults.Reagents.Kplus = New MeasureData(context.SourceMeasuredValues.ReagentValues("Kplus").Count - 1) {}
                Dim i As Integer = 0
                For Each Measure In context.SourceMeasuredValues.ReagentValues("Kplus")
                    Dim PointDict As New Dictionary(Of String, PointData)
                    If (Measure.Points.ContainsKey("Mix1")) Then
                        Dim ChannDict As New Dictionary(Of String, ChannelData)
                        If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                            Dim C1 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                            End If
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                            ChannDict.Add("Orange", C1)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim C2 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                            End If
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                            ChannDict.Add("Yellow", C2)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim C3 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                            End If
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                            ChannDict.Add("Green", C3)
                        End If
                        Dim P1 As New PointData(ChannDict)
                        P1.MixName = "Mix1"
                        PointDict.Add("Mix1", P1)
                    End If
                    SrcRunResults.Reagents.Kplus(i) = New MeasureData(PointDict)
                    i += 1
                Next
            End If
        End If
        ' OKOminus wells follow the same copy pattern. In ExecuteCalculate they are screened by
        ' the same no-Ct rule as Kminus.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("OKOminus")) Then
            If (Not context.SourceMeasuredValues.ReagentValues("OKOminus") Is Nothing) AndAlso context.SourceMeasuredValues.ReagentValues("OKOminus").Count > 0 Then
                SrcRunResults.Reagents.OKOminus = New MeasureData(context.SourceMeasuredValues.ReagentValues("OKOminus").Count - 1) {}
                Dim i As Integer = 0
                For Each Measure In context.SourceMeasuredValues.ReagentValues("OKOminus")
                    Dim PointDict As New Dictionary(Of String, PointData)
                    If (Measure.Points.ContainsKey("Mix1")) Then
                        Dim ChannDict As New Dictionary(Of String, ChannelData)
                        If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                            Dim C1 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                            End If
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                            ChannDict.Add("Orange", C1)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim C2 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                            End If
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                            ChannDict.Add("Yellow", C2)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim C3 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                            End If
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                            ChannDict.Add("Green", C3)
                        End If
                        Dim P1 As New PointData(ChannDict)
                        P1.MixName = "Mix1"
                        PointDict.Add("Mix1", P1)
                    End If
                    SrcRunResults.Reagents.OKOminus(i) = New MeasureData(PointDict)
                    i += 1
                Next
            End If
        End If
        ' Unlike the reagents, the sample array is always created, with no Nothing check, so
        ' Samples must exist. With zero samples the upper bound is -1, which yields an empty
        ' array, and every later loop over samples runs zero times.
        SrcRunResults.Samples = New SampleMeasureData(context.SourceMeasuredValues.Samples.Count - 1) {}
        Dim i1 As Integer = 0
        For Each Measure In context.SourceMeasuredValues.Samples
            Dim PointDict As New Dictionary(Of String, PointData)
            If (Measure.Points.ContainsKey("Mix1")) Then
                Dim ChannDict As New Dictionary(Of String, ChannelData)
                If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                    Dim C1 As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                    End If
                    If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                    If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                    If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                    ChannDict.Add("Orange", C1)
                End If
                If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                    Dim C2 As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                    End If
                    If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                    If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                    If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                    ChannDict.Add("Yellow", C2)
                End If
                If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                    Dim C3 As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                    End If
                    If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                    If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                    If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                    ChannDict.Add("Green", C3)
                End If
                Dim P1 As New PointData(ChannDict)
                P1.MixName = "Mix1"
                PointDict.Add("Mix1", P1)
            End If
            ' Slot i1 is created first, and its patient fields are then set on that same object,
            ' so these assignments must follow the constructor call.
            SrcRunResults.Samples(i1) = New SampleMeasureData(PointDict)
            SrcRunResults.Samples(i1).Age = Measure.Age
            SrcRunResults.Samples(i1).Sex = Measure.Sex
            ' Biomaterial arrives as text and is matched against three exact names. Any other
            ' text, Nothing included, leaves the field at the enum's zero value, which is
            ' NotDetermined. An unknown input therefore looks the same as an explicit
            ' NotDetermined.
            If (Measure.Biomaterial = "NotDetermined") Then
                SrcRunResults.Samples(i1).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (Measure.Biomaterial = "Smear") Then
                SrcRunResults.Samples(i1).Biomaterial = E_Biomaterials.Smear
            ElseIf (Measure.Biomaterial = "Swab") Then
                SrcRunResults.Samples(i1).Biomaterial = E_Biomaterials.Swab
            End If
            i1 += 1
        Next
        '*****************************************************************************
        '
        'ProcessedRunResults - processed results
        '
        '*****************************************************************************
        Dim ProcRunResults As New RunResultsData
        ' The processed tree is built by the same copy rules from ProcessedMeasuredValues and
        ' handed to ExecuteCalculate as its third argument. Its wells keep the same indexes as in
        ' the input lists.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kminus")) Then
            If (Not context.ProcessedMeasuredValues.ReagentValues("Kminus") Is Nothing) AndAlso context.ProcessedMeasuredValues.ReagentValues("Kminus").Count > 0 Then
                ProcRunResults.Reagents.Kminus = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("Kminus").Count - 1) {}
                Dim i As Integer = 0
                For Each Measure In context.ProcessedMeasuredValues.ReagentValues("Kminus")
                    Dim PointDict As New Dictionary(Of String, PointData)
                    If (Measure.Points.ContainsKey("Mix1")) Then
                        Dim ChannDict As New Dictionary(Of String, ChannelData)
                        If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                            Dim C1 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                            End If
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                            ChannDict.Add("Orange", C1)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim C2 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                            End If
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                            ChannDict.Add("Yellow", C2)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim C3 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                            End If
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                            ChannDict.Add("Green", C3)
                        End If
                        Dim P1 As New PointData(ChannDict)
                        P1.MixName = "Mix1"
                        PointDict.Add("Mix1", P1)
                    End If
                    ProcRunResults.Reagents.Kminus(i) = New MeasureData(PointDict)
                    i += 1
                Next
            End If
        End If
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kplus")) Then
            If (Not context.ProcessedMeasuredValues.ReagentValues("Kplus") Is Nothing) AndAlso context.ProcessedMeasuredValues.ReagentValues("Kplus").Count > 0 Then
                ProcRunResults.Reagents.Kplus = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("Kplus").Count - 1) {}
                Dim i As Integer = 0
                For Each Measure In context.ProcessedMeasuredValues.ReagentValues("Kplus")
                    Dim PointDict As New Dictionary(Of String, PointData)
                    If (Measure.Points.ContainsKey("Mix1")) Then
                        Dim ChannDict As New Dictionary(Of String, ChannelData)
                        If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                            Dim C1 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                            End If
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                            ChannDict.Add("Orange", C1)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim C2 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                            End If
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                            ChannDict.Add("Yellow", C2)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim C3 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                            End If
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                            ChannDict.Add("Green", C3)
                        End If
                        Dim P1 As New PointData(ChannDict)
                        P1.MixName = "Mix1"
                        PointDict.Add("Mix1", P1)
                    End If
                    ProcRunResults.Reagents.Kplus(i) = New MeasureData(PointDict)
                    i += 1
                Next
            End If
        End If
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("OKOminus")) Then
            If (Not context.ProcessedMeasuredValues.ReagentValues("OKOminus") Is Nothing) AndAlso context.ProcessedMeasuredValues.ReagentValues("OKOminus").Count > 0 Then
                ProcRunResults.Reagents.OKOminus = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("OKOminus").Count - 1) {}
                Dim i As Integer = 0
                For Each Measure In context.ProcessedMeasuredValues.ReagentValues("OKOminus")
                    Dim PointDict As New Dictionary(Of String, PointData)
                    If (Measure.Points.ContainsKey("Mix1")) Then
                        Dim ChannDict As New Dictionary(Of String, ChannelData)
                        If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                            Dim C1 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                            End If
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                            ChannDict.Add("Orange", C1)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim C2 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                            End If
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                            ChannDict.Add("Yellow", C2)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim C3 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                            End If
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                            ChannDict.Add("Green", C3)
                        End If
                        Dim P1 As New PointData(ChannDict)
                        P1.MixName = "Mix1"
                        PointDict.Add("Mix1", P1)
                    End If
                    ProcRunResults.Reagents.OKOminus(i) = New MeasureData(PointDict)
                    i += 1
                Next
            End If
        End If
        ' Processed samples are copied like the source ones, with their own counter i2, so the
        ' processed array has the same length as ProcessedMeasuredValues.Samples.
        ProcRunResults.Samples = New SampleMeasureData(context.ProcessedMeasuredValues.Samples.Count - 1) {}
        Dim i2 As Integer = 0
        For Each Measure In context.ProcessedMeasuredValues.Samples
            Dim PointDict As New Dictionary(Of String, PointData)
            If (Measure.Points.ContainsKey("Mix1")) Then
                Dim ChannDict As New Dictionary(Of String, ChannelData)
                If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                    Dim C1 As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                    End If
                    If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                    If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                    If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                    ChannDict.Add("Orange", C1)
                End If
                If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                    Dim C2 As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                    End If
                    If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                    If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                    If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                    ChannDict.Add("Yellow", C2)
                End If
                If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                    Dim C3 As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                    End If
                    If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                    If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                    If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                    ChannDict.Add("Green", C3)
                End If
                Dim P1 As New PointData(ChannDict)
                P1.MixName = "Mix1"
                PointDict.Add("Mix1", P1)
            End If
            ProcRunResults.Samples(i2) = New SampleMeasureData(PointDict)
            ProcRunResults.Samples(i2).Age = Measure.Age
            ProcRunResults.Samples(i2).Sex = Measure.Sex
            If (Measure.Biomaterial = "NotDetermined") Then
                ProcRunResults.Samples(i2).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (Measure.Biomaterial = "Smear") Then
                ProcRunResults.Samples(i2).Biomaterial = E_Biomaterials.Smear
            ElseIf (Measure.Biomaterial = "Swab") Then
                ProcRunResults.Samples(i2).Biomaterial = E_Biomaterials.Swab
            End If
            i2 += 1
        Next
        '*****************************************************************************
        '
        'FilteredRunResults - filtered results
        '
        '*****************************************************************************
        Dim FiltRunResults As New RunResultsData
        ' The filtered tree is the one ExecuteCalculate grades: the no-data test, every reagent
        ' check and every sample verdict read FilteredRunResults. A change to how these copies are
        ' built therefore changes verdicts directly.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kminus")) Then
            If (Not context.FilteredMeasuredValues.ReagentValues("Kminus") Is Nothing) AndAlso context.FilteredMeasuredValues.ReagentValues("Kminus").Count > 0 Then
                FiltRunResults.Reagents.Kminus = New MeasureData(context.FilteredMeasuredValues.ReagentValues("Kminus").Count - 1) {}
                Dim i As Integer = 0
                For Each Measure In context.FilteredMeasuredValues.ReagentValues("Kminus")
                    Dim PointDict As New Dictionary(Of String, PointData)
                    If (Measure.Points.ContainsKey("Mix1")) Then
                        Dim ChannDict As New Dictionary(Of String, ChannelData)
                        If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                            Dim C1 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                            End If
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                            ChannDict.Add("Orange", C1)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim C2 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                            End If
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                            ChannDict.Add("Yellow", C2)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim C3 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                            End If
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                            ChannDict.Add("Green", C3)
                        End If
                        Dim P1 As New PointData(ChannDict)
                        P1.MixName = "Mix1"
                        PointDict.Add("Mix1", P1)
                    End If
                    FiltRunResults.Reagents.Kminus(i) = New MeasureData(PointDict)
                    i += 1
                Next
            End If
        End If
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kplus")) Then
            If (Not context.FilteredMeasuredValues.ReagentValues("Kplus") Is Nothing) AndAlso context.FilteredMeasuredValues.ReagentValues("Kplus").Count > 0 Then
                FiltRunResults.Reagents.Kplus = New MeasureData(context.FilteredMeasuredValues.ReagentValues("Kplus").Count - 1) {}
                Dim i As Integer = 0
                For Each Measure In context.FilteredMeasuredValues.ReagentValues("Kplus")
                    Dim PointDict As New Dictionary(Of String, PointData)
                    If (Measure.Points.ContainsKey("Mix1")) Then
                        Dim ChannDict As New Dictionary(Of String, ChannelData)
                        If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                            Dim C1 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                            End If
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                            ChannDict.Add("Orange", C1)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim C2 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                            End If
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                            ChannDict.Add("Yellow", C2)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim C3 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                            End If
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                            ChannDict.Add("Green", C3)
                        End If
                        Dim P1 As New PointData(ChannDict)
                        P1.MixName = "Mix1"
                        PointDict.Add("Mix1", P1)
                    End If
                    FiltRunResults.Reagents.Kplus(i) = New MeasureData(PointDict)
                    i += 1
                Next
            End If
        End If
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("OKOminus")) Then
            If (Not context.FilteredMeasuredValues.ReagentValues("OKOminus") Is Nothing) AndAlso context.FilteredMeasuredValues.ReagentValues("OKOminus").Count > 0 Then
                FiltRunResults.Reagents.OKOminus = New MeasureData(context.FilteredMeasuredValues.ReagentValues("OKOminus").Count - 1) {}
                Dim i As Integer = 0
                For Each Measure In context.FilteredMeasuredValues.ReagentValues("OKOminus")
                    Dim PointDict As New Dictionary(Of String, PointData)
                    If (Measure.Points.ContainsKey("Mix1")) Then
                        Dim ChannDict As New Dictionary(Of String, ChannelData)
                        If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                            Dim C1 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                            End If
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                            ChannDict.Add("Orange", C1)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim C2 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                            End If
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                            ChannDict.Add("Yellow", C2)
                        End If
                        If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim C3 As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                            End If
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                            ChannDict.Add("Green", C3)
                        End If
                        Dim P1 As New PointData(ChannDict)
                        P1.MixName = "Mix1"
                        PointDict.Add("Mix1", P1)
                    End If
                    FiltRunResults.Reagents.OKOminus(i) = New MeasureData(PointDict)
                    i += 1
                Next
            End If
        End If
        ' The number of filtered samples fixes the number of sample verdicts. ExecuteCalculate
        ' sizes RetData.Samples from this array, and Calculate emits one SamplesResults entry per
        ' element.
        FiltRunResults.Samples = New SampleMeasureData(context.FilteredMeasuredValues.Samples.Count - 1) {}
        Dim i3 As Integer = 0
        For Each Measure In context.FilteredMeasuredValues.Samples
            Dim PointDict As New Dictionary(Of String, PointData)
            If (Measure.Points.ContainsKey("Mix1")) Then
                Dim ChannDict As New Dictionary(Of String, ChannelData)
                If (Measure.Points("Mix1").Channels.ContainsKey("Orange")) Then
                    Dim C1 As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Orange")) Then C1.Info = context.ChannelsInfo("Mix1")("Orange")
                    End If
                    If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct")) Then C1.Ct = Measure.Points("Mix1").Channels("Orange").Values("Ct")
                    If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues")) Then C1.FluorescenceValues = Measure.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                    If (Measure.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold")) Then C1.Threashold = Measure.Points("Mix1").Channels("Orange").Values("Threashold")
                    ChannDict.Add("Orange", C1)
                End If
                If (Measure.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                    Dim C2 As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then C2.Info = context.ChannelsInfo("Mix1")("Yellow")
                    End If
                    If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Ct")) Then C2.Ct = Measure.Points("Mix1").Channels("Yellow").Values("Ct")
                    If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("FluorescenceValues")) Then C2.FluorescenceValues = Measure.Points("Mix1").Channels("Yellow").Values("FluorescenceValues")
                    If (Measure.Points("Mix1").Channels("Yellow").Values.ContainsKey("Threashold")) Then C2.Threashold = Measure.Points("Mix1").Channels("Yellow").Values("Threashold")
                    ChannDict.Add("Yellow", C2)
                End If
                If (Measure.Points("Mix1").Channels.ContainsKey("Green")) Then
                    Dim C3 As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then C3.Info = context.ChannelsInfo("Mix1")("Green")
                    End If
                    If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Ct")) Then C3.Ct = Measure.Points("Mix1").Channels("Green").Values("Ct")
                    If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues")) Then C3.FluorescenceValues = Measure.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                    If (Measure.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold")) Then C3.Threashold = Measure.Points("Mix1").Channels("Green").Values("Threashold")
                    ChannDict.Add("Green", C3)
                End If
                Dim P1 As New PointData(ChannDict)
                P1.MixName = "Mix1"
                PointDict.Add("Mix1", P1)
            End If
            ' Filtered samples keep their input order, so SamplesResults entry k in the returned
            ' context belongs to the k-th filtered sample.
            FiltRunResults.Samples(i3) = New SampleMeasureData(PointDict)
            FiltRunResults.Samples(i3).Age = Measure.Age
            FiltRunResults.Samples(i3).Sex = Measure.Sex
            If (Measure.Biomaterial = "NotDetermined") Then
                FiltRunResults.Samples(i3).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (Measure.Biomaterial = "Smear") Then
                FiltRunResults.Samples(i3).Biomaterial = E_Biomaterials.Smear
            ElseIf (Measure.Biomaterial = "Swab") Then
                FiltRunResults.Samples(i3).Biomaterial = E_Biomaterials.Swab
            End If
            i3 += 1
        Next
        '*****************************************************************************
        '
        'Final results
        '
        '*****************************************************************************
        Dim FullResults As EndResultsData = ExecuteCalculate(SerieValues, SrcRunResults, ProcRunResults, FiltRunResults)
        'Transform FullResults to ResultsContext
        Dim RetData As New ResultContext
        ' RunStatus is Ok unless ExecuteCalculate found no Ct at all. In that case its Samples and
        ' reagent arrays are Nothing, every mapping block below is skipped, and only the status
        ' and the two messages are returned.
        RetData.RunStatus = FullResults.RunStatus
        RetData.ErrorMessage1 = FullResults.RunComment1
        RetData.ErrorMessage2 = FullResults.RunComment2

        ' All four mapping blocks share these working variables. Each one is given a new instance
        ' before it is filled, so nothing carries over from one well to the next.
        Dim tmpList As List(Of EndResult)
        Dim tmpEndResult As EndResult
        Dim tmpResult As EnumTestResult
        Dim tmpAddResult As AdditionalResultForChannel
        Dim tmpAddMixResult As AdditionalResultForMix
        ' The list is registered under its reagent key before it is filled. Because the dictionary
        ' holds a reference, entries added in the loop appear in the context. A key is added only
        ' for reagents that ExecuteCalculate graded, so callers must test for Kminus before
        ' reading it.
        If Not FullResults.Reagents.Kminus Is Nothing Then
            tmpList = New List(Of EndResult)
            RetData.ReagentResults.Add("Kminus", tmpList)
            If Not FullResults.Reagents.Kminus Is Nothing Then
                For Each reagent In FullResults.Reagents.Kminus
                    tmpEndResult = New EndResult()
                    tmpList.Add(tmpEndResult)
                    ' If the EndResult already holds a Res1 entry, that entry is reused and
                    ' overwritten; otherwise the fresh EnumTestResult is added. Either way, one
                    ' Res1 entry ends up carrying this well's values.
                    If Not reagent.Res1 Is Nothing Then
                        tmpResult = New EnumTestResult()
                        If tmpEndResult.TestResults.ContainsKey("Res1") Then
                            tmpResult = DirectCast(tmpEndResult.TestResults("Res1"), EnumTestResult)
                        Else
                            tmpEndResult.TestResults.Add("Res1", tmpResult)
                        End If
                        tmpResult.ErrorMessage1 = reagent.Res1.ErrorMessage1
                        tmpResult.ErrorMessage2 = reagent.Res1.ErrorMessage2
                        tmpResult.IsError = reagent.Res1.IsError
                        ' Each enum member maps to a string spelled the same way. A value outside
                        ' these seven leaves Result as EnumTestResult initialised it. Adding a
                        ' member to Res1AvailableValues therefore needs a matching case here and
                        ' in the three other Res1 mappings.
                        Select Case reagent.Res1.Result
                            Case Res1AvailableValues.Positive
                                tmpResult.Result = "Positive"
                            Case Res1AvailableValues.Negative
                                tmpResult.Result = "Negative"
                            Case Res1AvailableValues.Controversial
                                tmpResult.Result = "Controversial"
                            Case Res1AvailableValues.Invalid
                                tmpResult.Result = "Invalid"
                            Case Res1AvailableValues.Ok
                                tmpResult.Result = "Ok"
                            Case Res1AvailableValues.Error_Failure
                                tmpResult.Result = "Error_Failure"
                            Case Res1AvailableValues.Error_Contamination
                                tmpResult.Result = "Error_Contamination"
                        End Select
                    End If
                    ' For reagent wells, CreateReagentEndResult gives Res1 and Res2 the same
                    ' verdict and messages, so the two entries written here carry identical
                    ' content.
                    If Not reagent.Res2 Is Nothing Then
                        tmpResult = New EnumTestResult()
                        If tmpEndResult.TestResults.ContainsKey("Res2") Then
                            tmpResult = DirectCast(tmpEndResult.TestResults("Res2"), EnumTestResult)
                        Else
                            tmpEndResult.TestResults.Add("Res2", tmpResult)
                        End If
                        tmpResult.ErrorMessage1 = reagent.Res2.ErrorMessage1
                        tmpResult.ErrorMessage2 = reagent.Res2.ErrorMessage2
                        tmpResult.IsError = reagent.Res2.IsError
                        ' Res2AvailableValues has the same members in the same order as
                        ' Res1AvailableValues, and the strings are the same, so a consumer sees
                        ' one vocabulary for both tests.
                        Select Case reagent.Res2.Result
                            Case Res2AvailableValues.Positive
                                tmpResult.Result = "Positive"
                            Case Res2AvailableValues.Negative
                                tmpResult.Result = "Negative"
                            Case Res2AvailableValues.Controversial
                                tmpResult.Result = "Controversial"
                            Case Res2AvailableValues.Invalid
                                tmpResult.Result = "Invalid"
                            Case Res2AvailableValues.Ok
                                tmpResult.Result = "Ok"
                            Case Res2AvailableValues.Error_Failure
                                tmpResult.Result = "Error_Failure"
                            Case Res2AvailableValues.Error_Contamination
                                tmpResult.Result = "Error_Contamination"
                        End Select
                    End If
                    ' A Mix1 block with all three colours is added for every Kminus well, whether
                    ' or not the input had those channels. A colour absent from the input reports
                    ' Ct 0, the default of SampleChannelForMixAdditionalResultData. A 0 here can
                    ' also come from a channel whose Ct key was missing.
                    tmpAddMixResult = New AdditionalResultForMix()
                    tmpEndResult.AdditionalMixResults.Add("Mix1", tmpAddMixResult)
                    tmpAddResult = New AdditionalResultForChannel()
                    tmpAddMixResult.ChannelResults.Add("Green", tmpAddResult)
                    If tmpAddResult.Results.ContainsKey("Ct") Then
                        ' The Green, Orange and Yellow objects read here are the same ones
                        ' CreateEndResult wrote through Channels.All by Info.Name, so these fields
                        ' see those writes.
                        tmpAddResult.Results("Ct") = reagent.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        tmpAddResult.Results.Add("Ct", reagent.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    tmpAddResult = New AdditionalResultForChannel()
                    tmpAddMixResult.ChannelResults.Add("Orange", tmpAddResult)
                    If tmpAddResult.Results.ContainsKey("Ct") Then
                        tmpAddResult.Results("Ct") = reagent.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        tmpAddResult.Results.Add("Ct", reagent.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                    tmpAddResult = New AdditionalResultForChannel()
                    tmpAddMixResult.ChannelResults.Add("Yellow", tmpAddResult)
                    If tmpAddResult.Results.ContainsKey("Ct") Then
                        tmpAddResult.Results("Ct") = reagent.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        tmpAddResult.Results.Add("Ct", reagent.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If
                Next
            End If
        End If
        ' Kplus results follow the Kminus mapping. A failed Kplus well arrives here as
        ' Error_Failure in both tests, whereas failed Kminus and OKOminus wells arrive as
        ' Error_Contamination.
        If Not FullResults.Reagents.Kplus Is Nothing Then
            tmpList = New List(Of EndResult)
            RetData.ReagentResults.Add("Kplus", tmpList)
            If Not FullResults.Reagents.Kplus Is Nothing Then
                For Each reagent In FullResults.Reagents.Kplus
                    tmpEndResult = New EndResult()
                    tmpList.Add(tmpEndResult)
                    If Not reagent.Res1 Is Nothing Then
                        tmpResult = New EnumTestResult()
                        If tmpEndResult.TestResults.ContainsKey("Res1") Then
                            tmpResult = DirectCast(tmpEndResult.TestResults("Res1"), EnumTestResult)
                        Else
                            tmpEndResult.TestResults.Add("Res1", tmpResult)
                        End If
                        tmpResult.ErrorMessage1 = reagent.Res1.ErrorMessage1
                        tmpResult.ErrorMessage2 = reagent.Res1.ErrorMessage2
                        tmpResult.IsError = reagent.Res1.IsError
                        Select Case reagent.Res1.Result
                            Case Res1AvailableValues.Positive
                                tmpResult.Result = "Positive"
                            Case Res1AvailableValues.Negative
                                tmpResult.Result = "Negative"
                            Case Res1AvailableValues.Controversial
                                tmpResult.Result = "Controversial"
                            Case Res1AvailableValues.Invalid
                                tmpResult.Result = "Invalid"
                            Case Res1AvailableValues.Ok
                                tmpResult.Result = "Ok"
                            Case Res1AvailableValues.Error_Failure
                                tmpResult.Result = "Error_Failure"
                            Case Res1AvailableValues.Error_Contamination
                                tmpResult.Result = "Error_Contamination"
                        End Select
                    End If
                    If Not reagent.Res2 Is Nothing Then
                        tmpResult = New EnumTestResult()
                        If tmpEndResult.TestResults.ContainsKey("Res2") Then
                            tmpResult = DirectCast(tmpEndResult.TestResults("Res2"), EnumTestResult)
                        Else
                            tmpEndResult.TestResults.Add("Res2", tmpResult)
                        End If
                        tmpResult.ErrorMessage1 = reagent.Res2.ErrorMessage1
                        tmpResult.ErrorMessage2 = reagent.Res2.ErrorMessage2
                        tmpResult.IsError = reagent.Res2.IsError
                        Select Case reagent.Res2.Result
                            Case Res2AvailableValues.Positive
                                tmpResult.Result = "Positive"
                            Case Res2AvailableValues.Negative
                                tmpResult.Result = "Negative"
                            Case Res2AvailableValues.Controversial
                                tmpResult.Result = "Controversial"
                            Case Res2AvailableValues.Invalid
                                tmpResult.Result = "Invalid"
                            Case Res2AvailableValues.Ok
                                tmpResult.Result = "Ok"
                            Case Res2AvailableValues.Error_Failure
                                tmpResult.Result = "Error_Failure"
                            Case Res2AvailableValues.Error_Contamination
                                tmpResult.Result = "Error_Contamination"
                        End Select
                    End If
                    tmpAddMixResult = New AdditionalResultForMix()
                    tmpEndResult.AdditionalMixResults.Add("Mix1", tmpAddMixResult)
                    tmpAddResult = New AdditionalResultForChannel()
                    tmpAddMixResult.ChannelResults.Add("Green", tmpAddResult)
                    If tmpAddResult.Results.ContainsKey("Ct") Then
                        tmpAddResult.Results("Ct") = reagent.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        tmpAddResult.Results.Add("Ct", reagent.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    tmpAddResult = New AdditionalResultForChannel()
                    tmpAddMixResult.ChannelResults.Add("Orange", tmpAddResult)
                    If tmpAddResult.Results.ContainsKey("Ct") Then
                        tmpAddResult.Results("Ct") = reagent.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        tmpAddResult.Results.Add("Ct", reagent.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                    tmpAddResult = New AdditionalResultForChannel()
                    tmpAddMixResult.ChannelResults.Add("Yellow", tmpAddResult)
                    If tmpAddResult.Results.ContainsKey("Ct") Then
                        tmpAddResult.Results("Ct") = reagent.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        tmpAddResult.Results.Add("Ct", reagent.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If
                Next
            End If
        End If
        ' ExecuteCalculate grades OKOminus before Kplus, but this block maps it after Kplus. The
        ' order has no effect, because each reagent writes under its own key.
        If Not FullResults.Reagents.OKOminus Is Nothing Then
            tmpList = New List(Of EndResult)
            RetData.ReagentResults.Add("OKOminus", tmpList)
            If Not FullResults.Reagents.OKOminus Is Nothing Then
                For Each reagent In FullResults.Reagents.OKOminus
                    tmpEndResult = New EndResult()
                    tmpList.Add(tmpEndResult)
                    If Not reagent.Res1 Is Nothing Then
                        tmpResult = New EnumTestResult()
                        If tmpEndResult.TestResults.ContainsKey("Res1") Then
                            tmpResult = DirectCast(tmpEndResult.TestResults("Res1"), EnumTestResult)
                        Else
                            tmpEndResult.TestResults.Add("Res1", tmpResult)
                        End If
                        tmpResult.ErrorMessage1 = reagent.Res1.ErrorMessage1
                        tmpResult.ErrorMessage2 = reagent.Res1.ErrorMessage2
                        tmpResult.IsError = reagent.Res1.IsError
                        Select Case reagent.Res1.Result
                            Case Res1AvailableValues.Positive
                                tmpResult.Result = "Positive"
                            Case Res1AvailableValues.Negative
                                tmpResult.Result = "Negative"
                            Case Res1AvailableValues.Controversial
                                tmpResult.Result = "Controversial"
                            Case Res1AvailableValues.Invalid
                                tmpResult.Result = "Invalid"
                            Case Res1AvailableValues.Ok
                                tmpResult.Result = "Ok"
                            Case Res1AvailableValues.Error_Failure
                                tmpResult.Result = "Error_Failure"
                            Case Res1AvailableValues.Error_Contamination
                                tmpResult.Result = "Error_Contamination"
                        End Select
                    End If
                    If Not reagent.Res2 Is Nothing Then
                        tmpResult = New EnumTestResult()
                        If tmpEndResult.TestResults.ContainsKey("Res2") Then
                            tmpResult = DirectCast(tmpEndResult.TestResults("Res2"), EnumTestResult)
                        Else
                            tmpEndResult.TestResults.Add("Res2", tmpResult)
                        End If
                        tmpResult.ErrorMessage1 = reagent.Res2.ErrorMessage1
                        tmpResult.ErrorMessage2 = reagent.Res2.ErrorMessage2
                        tmpResult.IsError = reagent.Res2.IsError
                        Select Case reagent.Res2.Result
                            Case Res2AvailableValues.Positive
                                tmpResult.Result = "Positive"
                            Case Res2AvailableValues.Negative
                                tmpResult.Result = "Negative"
                            Case Res2AvailableValues.Controversial
                                tmpResult.Result = "Controversial"
                            Case Res2AvailableValues.Invalid
                                tmpResult.Result = "Invalid"
                            Case Res2AvailableValues.Ok
                                tmpResult.Result = "Ok"
                            Case Res2AvailableValues.Error_Failure
                                tmpResult.Result = "Error_Failure"
                            Case Res2AvailableValues.Error_Contamination
                                tmpResult.Result = "Error_Contamination"
                        End Select
                    End If
                    tmpAddMixResult = New AdditionalResultForMix()
                    tmpEndResult.AdditionalMixResults.Add("Mix1", tmpAddMixResult)
                    tmpAddResult = New AdditionalResultForChannel()
                    tmpAddMixResult.ChannelResults.Add("Green", tmpAddResult)
                    If tmpAddResult.Results.ContainsKey("Ct") Then
                        tmpAddResult.Results("Ct") = reagent.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        tmpAddResult.Results.Add("Ct", reagent.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    tmpAddResult = New AdditionalResultForChannel()
                    tmpAddMixResult.ChannelResults.Add("Orange", tmpAddResult)
                    If tmpAddResult.Results.ContainsKey("Ct") Then
                        tmpAddResult.Results("Ct") = reagent.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        tmpAddResult.Results.Add("Ct", reagent.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                    tmpAddResult = New AdditionalResultForChannel()
                    tmpAddMixResult.ChannelResults.Add("Yellow", tmpAddResult)
                    If tmpAddResult.Results.ContainsKey("Ct") Then
                        tmpAddResult.Results("Ct") = reagent.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        tmpAddResult.Results.Add("Ct", reagent.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If
                Next
            End If
        End If
        ' Sample results are appended to SamplesResults by index, so the list order equals the
        ' filtered sample order. Each sample's Res1 and Res2 are graded independently, so unlike a
        ' reagent's they can differ.
        If Not FullResults.Samples Is Nothing Then
            For i As Integer = 0 To FullResults.Samples.Length - 1
                tmpEndResult = New EndResult()
                RetData.SamplesResults.Add(tmpEndResult)
                If Not FullResults.Samples(i).Res1 Is Nothing Then
                    tmpResult = New EnumTestResult()
                    If tmpEndResult.TestResults.ContainsKey("Res1") Then
                        tmpResult = DirectCast(tmpEndResult.TestResults("Res1"), EnumTestResult)
                    Else
                        tmpEndResult.TestResults.Add("Res1", tmpResult)
                    End If
                    tmpResult.ErrorMessage1 = FullResults.Samples(i).Res1.ErrorMessage1
                    tmpResult.ErrorMessage2 = FullResults.Samples(i).Res1.ErrorMessage2
                    tmpResult.IsError = FullResults.Samples(i).Res1.IsError
                    Select Case FullResults.Samples(i).Res1.Result
                        Case Res1AvailableValues.Positive
                            tmpResult.Result = "Positive"
                        Case Res1AvailableValues.Negative
                            tmpResult.Result = "Negative"
                        Case Res1AvailableValues.Controversial
                            tmpResult.Result = "Controversial"
                        Case Res1AvailableValues.Invalid
                            tmpResult.Result = "Invalid"
                        Case Res1AvailableValues.Ok
                            tmpResult.Result = "Ok"
                        Case Res1AvailableValues.Error_Failure
                            tmpResult.Result = "Error_Failure"
                        Case Res1AvailableValues.Error_Contamination
                            tmpResult.Result = "Error_Contamination"
                    End Select
                End If
                If Not FullResults.Samples(i).Res2 Is Nothing Then
                    tmpResult = New EnumTestResult()
                    If tmpEndResult.TestResults.ContainsKey("Res2") Then
                        tmpResult = DirectCast(tmpEndResult.TestResults("Res2"), EnumTestResult)
                    Else
                        tmpEndResult.TestResults.Add("Res2", tmpResult)
                    End If
                    tmpResult.ErrorMessage1 = FullResults.Samples(i).Res2.ErrorMessage1
                    tmpResult.ErrorMessage2 = FullResults.Samples(i).Res2.ErrorMessage2
                    tmpResult.IsError = FullResults.Samples(i).Res2.IsError
                    Select Case FullResults.Samples(i).Res2.Result
                        Case Res2AvailableValues.Positive
                            tmpResult.Result = "Positive"
                        Case Res2AvailableValues.Negative
                            tmpResult.Result = "Negative"
                        Case Res2AvailableValues.Controversial
                            tmpResult.Result = "Controversial"
                        Case Res2AvailableValues.Invalid
                            tmpResult.Result = "Invalid"
                        Case Res2AvailableValues.Ok
                            tmpResult.Result = "Ok"
                        Case Res2AvailableValues.Error_Failure
                            tmpResult.Result = "Error_Failure"
                        Case Res2AvailableValues.Error_Contamination
                            tmpResult.Result = "Error_Contamination"
                    End Select
                End If
                ' The per-channel Ct reports for samples come from CreateEndResult, which copied
                ' C.Ct for each channel of Mix1. Colours not present in the sample keep 0.
                tmpAddMixResult = New AdditionalResultForMix()
                tmpEndResult.AdditionalMixResults.Add("Mix1", tmpAddMixResult)
                tmpAddResult = New AdditionalResultForChannel()
                tmpAddMixResult.ChannelResults.Add("Green", tmpAddResult)
                If tmpAddResult.Results.ContainsKey("Ct") Then
                    tmpAddResult.Results("Ct") = FullResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                Else
                    tmpAddResult.Results.Add("Ct", FullResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                End If
                tmpAddResult = New AdditionalResultForChannel()
                tmpAddMixResult.ChannelResults.Add("Orange", tmpAddResult)
                If tmpAddResult.Results.ContainsKey("Ct") Then
                    tmpAddResult.Results("Ct") = FullResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                Else
                    tmpAddResult.Results.Add("Ct", FullResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                End If
                tmpAddResult = New AdditionalResultForChannel()
                tmpAddMixResult.ChannelResults.Add("Yellow", tmpAddResult)
                If tmpAddResult.Results.ContainsKey("Ct") Then
                    tmpAddResult.Results("Ct") = FullResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                Else
                    tmpAddResult.Results.Add("Ct", FullResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                End If
            Next
        End If
        ' RetData holds only status values, verdict strings, flags, messages and Ct values; none
        ' of the intermediate trees built above are returned.
        Return RetData
    End Function

    ''' <summary>
    ''' Appends add1 followed by add2 to src, inserting ", " first when src already holds text. It
    ''' writes the result back through ByRef, and callers ignore the return value, so the argument
    ''' must be a variable. For example, starting from "", Apnd with "A" and "x" gives "Ax", and a
    ''' second call with "B" and "x" gives "Ax, Bx". src must not be Nothing, since src.Length is
    ''' read first.
    ''' </summary>
    Public Function Apnd(ByRef src As String, ByVal add1 As String, ByVal add2 As String) As String
        If src.Length = 0 Then
            src = src + add1 + add2
        Else
            src = src + ", " + add1 + add2
        End If
        Return src
    End Function

    ''' <summary>
    ''' Wraps a non-empty src in parentheses, writes it back through ByRef and returns the same
    ''' text: "Ax, Bx" becomes "(Ax, Bx)". In Visual Basic, comparing a string with Nothing using =
    ''' is also true for "", so both Nothing and empty text are returned unchanged. A passing
    ''' reagent well therefore keeps Nothing messages.
    ''' </summary>
    Public Function Brackets(ByRef src As String) As String
        If src = Nothing Then Return src
        If src.Length = 0 Then Return src
        src = "(" + src + ")"
        Return src
    End Function
    ''' <summary>
    ''' Returns True when the channel has no usable Ct: positive infinity, negative infinity or
    ''' exactly 0. The reagent screens use it to mean "no amplification". A Ct of 0.5 returns False
    ''' and so counts as a Ct.
    ''' </summary>
    Public Function InfinityCheck(ByRef channel As ChannelData) As Boolean

        If Double.IsPositiveInfinity(channel.Ct) Or channel.Ct = 0 Or Double.IsNegativeInfinity(channel.Ct) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Places a channel against a single threshold. It returns 4 when InfinityCheck finds no Ct, 1
    ''' when Ct is at or below ctvko, and 3 when Ct is above it; it never returns 2. With ctvko 33:
    ''' Ct 30 gives 1, Ct 33 gives 1, Ct 35 gives 3 and Ct 0 gives 4. The Kplus test "&gt; 2"
    ''' therefore fails both a late VKO signal and a missing one.
    ''' </summary>
    Public Function GetIntervalPoint(ByRef channel As ChannelData, ByVal ctvko As Double) As Integer
        If InfinityCheck(channel) Then
            Return 4
        End If

        If channel.Ct <= ctvko Then
            Return 1
        Else
            Return 3
        End If

    End Function


    ''' <summary>
    ''' Returns one threshold from SerieValues by member name. For a VKO channel it reads the member
    ''' named FullVKOName. For any other channel it reads the member formed from ResPrefix and the
    ''' channel's TestDetecting: for example, "CtMax" and "Res2" give CtMaxRes2. The value arrives
    ''' through late binding and is converted to Double on return.
    ''' </summary>
    Public Function GetCon(ByRef channel As ChannelData, ByVal SerieValues As SerieData, ByVal ResPrefix As String, ByVal FullVKOName As String) As Double


        If channel.Info.IsVko Then
            Return CallByName(SerieValues, FullVKOName, CallType.Get)
        Else
            Return CallByName(SerieValues, ResPrefix + channel.Info.TestDetecting, CallType.Get)
        End If

    End Function

    ''' <summary>
    ''' Grades a non-VKO channel against its test's limits in SerieValues. It returns 4 when there
    ''' is no Ct, -1 when either limit is 0, 1 when Ct ≤ CtMin, 3 when Ct &gt; CtMax, and 2
    ''' otherwise. With CtMin 30 and CtMax 35: Ct 28 gives 1, 30 gives 1, 32 gives 2, 35 gives 2 and
    ''' 36 gives 3. The codes are whole numbers returned as Double, so the sample grading wraps them
    ''' in CInt.
    ''' </summary>
    Public Function GetIntervalPoint(ByRef channel As ChannelData, ByVal SerieValues As SerieData, ByVal MinResPrefix As String, ByVal MaxResPrefix As String) As Double

        If InfinityCheck(channel) Then
            Return 4
        End If
        Dim CtResMin, CtResMax As Double

        ' The member names are built at run time. A channel whose TestDetecting is "Res1" reads
        ' CtMinRes1 and CtMaxRes1. A TestDetecting value with no matching SerieData member makes
        ' CallByName throw.
        CtResMin = CallByName(SerieValues, MinResPrefix + channel.Info.TestDetecting, CallType.Get)
        CtResMax = CallByName(SerieValues, MaxResPrefix + channel.Info.TestDetecting, CallType.Get)
        ' A limit of 0 is what a setting absent from the context leaves behind, and -1 then means
        ' "cannot grade". This check comes after the no-Ct test, so a channel without a Ct still
        ' gets 4 even when its limits are missing.
        If CtResMax = 0 Or CtResMin = 0 Then Return -1
        If channel.Ct <= CtResMin Then
            Return 1
        ElseIf channel.Ct > CtResMax Then
            Return 3
        Else
            Return 2
        End If


    End Function

    ''' <summary>
    ''' Grades the filtered measurements using the series settings and returns verdicts for every
    ''' reagent well and sample. The steps run in a fixed order. The no-data test can return early,
    ''' before anything is graded. Kminus, OKOminus and Kplus wells are screened next. Last, each
    ''' sample is placed into a Ct group per test and given Res1 and Res2 verdicts, and a VKO check
    ''' can override both.
    ''' </summary>
    Public Function ExecuteCalculate(ByVal SerieValues As SerieData, ByVal SrcRunResults As RunResultsData, ByVal ProcessedRunResults As RunResultsData, ByVal FilteredRunResults As RunResultsData) As EndResultsData

        '*****************************************************************************
        '
        'Проверяем на наличие значений Ct!=НД
        '
        '*****************************************************************************
        Dim RetData As New EndResultsData
        ' Only the no-data branch below changes RunStatus. Failed controls and invalid samples do
        ' not change it; they are reported per well through Res1 and Res2.
        RetData.RunStatus = E_RunStatus.Ok
        Dim HasData As Boolean = False
        ' HasData becomes True as soon as any channel anywhere holds a Ct other than positive
        ' infinity. The three reagent calls always run, and CheckCtForNotNull returns False for a
        ' reagent array that is Nothing.
        HasData = HasData Or Me.CheckCtForNotNull(FilteredRunResults.Reagents.Kminus)
        HasData = HasData Or Me.CheckCtForNotNull(FilteredRunResults.Reagents.Kplus)
        HasData = HasData Or Me.CheckCtForNotNull(FilteredRunResults.Reagents.OKOminus)
        Dim j As Integer = 0
        ' Samples are scanned only while no data has been found, and the scan stops at the first
        ' sample with a Ct. On a run whose Kminus already has a Ct, no sample is checked here.
        While j < FilteredRunResults.Samples.Length And (Not HasData)
            HasData = HasData Or Me.CheckCtForNotNull(FilteredRunResults.Samples(j))
            j += 1
        End While
        ' With no Ct anywhere, the run fails as a whole. RetData keeps Samples and every reagent
        ' array at Nothing and carries the English and Russian no-data texts, which Calculate
        ' copies into ErrorMessage1 and ErrorMessage2.
        If Not HasData Then
            RetData.RunStatus = E_RunStatus.Error_NoData
            RetData.RunComment1 = SerieValues.NoDataErrorMessageEng
            RetData.RunComment2 = SerieValues.NoDataErrorMessageRus
            Return RetData
        End If
        '*****************************************************************************
        '
        'Описываем важные данные серии, необходимые для расчетов
        '
        '*****************************************************************************
        Dim i As Integer
        ' All three reagent loops share these flags, the current well and the two message buffers,
        ' and reset them at the start of every well, so one well's failure never carries into the
        ' next. GradeIn collects English names and ChannelBinding1 texts; GradeOut collects
        ' Russian names and ChannelBinding2 texts.
        Dim Reagent_VKO_Ct_Wrong As Boolean = False
        Dim Reagent_RES_Ct_Wrong As Boolean = False
        Dim Reagent As MeasureData = Nothing
        Dim GradeIn, GradeOut As String
        '*****************************************************************************
        '
        'Отбраковка реагентных лунок KMinus
        '
        '*****************************************************************************
        If Not FilteredRunResults.Reagents.Kminus Is Nothing Then
            With FilteredRunResults.Reagents.Kminus
                ' One verdict slot per filtered Kminus well, aligned index for index.
                RetData.Reagents.Kminus = New EndResultData(.Length - 1) {}

                For i = 0 To .Length - 1

                    Reagent = FilteredRunResults.Reagents.Kminus(i)
                    Dim Failure As String = SerieValues.FailurePos
                    GradeIn = ""
                    GradeOut = ""
                    Reagent_VKO_Ct_Wrong = False
                    Reagent_RES_Ct_Wrong = False
                    ' Every channel of every mix in the well is inspected. For Kminus, any channel
                    ' that shows a Ct, whether VKO or not, flags the well; a channel is clean only
                    ' when InfinityCheck reports no Ct. Each offending channel adds one entry to
                    ' both texts, so two bad channels give two comma-separated entries.
                    For Each Point As PointData In FilteredRunResults.Reagents.Kminus(i).All.Values
                        If Not Point Is Nothing Then
                            For Each C As ChannelData In Point.All.Values
                                If Not C Is Nothing Then
                                    If C.Info.IsVko Then
                                        'Если КТ ВКО - вакцин-контрольного образца больше указанного – реагентные лунки признаются недействительными
                                        If Not InfinityCheck(C) Then
                                            Reagent_VKO_Ct_Wrong = True
                                            Apnd(GradeIn, SerieValues.VkoNameEng, Failure)
                                            Apnd(GradeOut, SerieValues.VkoNameRus, Failure)

                                        End If
                                    Else
                                        'Если полученные значения Сt перед обследуемыми образцами отличаются от НД, то подставляется ошибка отрицательного (для К-) или положительного (для К+) ответа в зависимости от того, для какой пробирки контроль неверен
                                        If Not InfinityCheck(C) Then
                                            Reagent_RES_Ct_Wrong = True
                                            ' A non-VKO channel is named through its bindings, so
                                            ' the text says which channel amplified; a VKO channel
                                            ' is named by the series' VKO name instead.
                                            Apnd(GradeIn, C.Info.ChannelBinding1, Failure)
                                            Apnd(GradeOut, C.Info.ChannelBinding2, Failure)
                                        End If

                                    End If

                                End If
                            Next

                        End If
                    Next
                    ' A flagged well gets Error_Contamination in both tests, with IsError True and
                    ' the bracketed texts; otherwise the short overload marks it Ok with no
                    ' messages. For example, if only one non-VKO channel shows a Ct, say 31,
                    ' GradeIn holds its ChannelBinding1 followed by FailurePos. The stored message
                    ' is that text in parentheses.
                    If (Reagent_VKO_Ct_Wrong Or Reagent_RES_Ct_Wrong) Then
                        RetData.Reagents.Kminus(i) = CreateReagentEndResult(Reagent, Res1AvailableValues.Error_Contamination, True, GradeIn, GradeOut, i)
                    Else
                        RetData.Reagents.Kminus(i) = CreateReagentEndResult(Reagent, i)
                    End If
                Next

            End With
        End If
        '*****************************************************************************
        '
        'Отбраковка реагентных лунок ОКО-
        '
        '*****************************************************************************
        If Not FilteredRunResults.Reagents.OKOminus Is Nothing Then
            ' OKOminus wells are judged by the Kminus rule: any Ct on any channel, VKO included,
            ' marks the well Error_Contamination with FailurePos texts.
            With FilteredRunResults.Reagents.OKOminus
                RetData.Reagents.OKOminus = New EndResultData(.Length - 1) {}
                For i = 0 To .Length - 1
                    Dim Failure As String = SerieValues.FailurePos
                    GradeIn = ""
                    GradeOut = ""
                    Reagent_VKO_Ct_Wrong = False
                    Reagent_RES_Ct_Wrong = False
                    Reagent = FilteredRunResults.Reagents.OKOminus(i)
                    For Each Point As PointData In FilteredRunResults.Reagents.OKOminus(i).All.Values
                        If Not Point Is Nothing Then
                            For Each C As ChannelData In Point.All.Values
                                If Not C Is Nothing Then
                                    If C.Info.IsVko Then
                                        'Если КТ ВКО - вакцин-контрольного образца больше указанного – реагентные лунки признаются недействительными
                                        If Not InfinityCheck(C) Then
                                            Reagent_VKO_Ct_Wrong = True
                                            Apnd(GradeIn, SerieValues.VkoNameEng, Failure)
                                            Apnd(GradeOut, SerieValues.VkoNameRus, Failure)

                                        End If
                                    Else
                                        'Если полученные значения Сt перед обследуемыми образцами отличаются от НД, то подставляется ошибка отрицательного (для К-) или положительного (для К+) ответа в зависимости от того, для какой пробирки контроль неверен
                                        If Not InfinityCheck(C) Then
                                            Reagent_RES_Ct_Wrong = True
                                            Apnd(GradeIn, C.Info.ChannelBinding1, Failure)
                                            Apnd(GradeOut, C.Info.ChannelBinding2, Failure)
                                            ' Writes an entry to the application log for each
                                            ' offending non-VKO channel in an OKOminus well.
                                            My.Application.Log.WriteEntry("2")
                                        End If

                                    End If

                                End If
                            Next

                        End If
                    Next
                    ' The accumulated English text is logged for every OKOminus well, including an
                    ' empty string when the well passed.
                    My.Application.Log.WriteEntry(GradeIn)
                    If (Reagent_VKO_Ct_Wrong Or Reagent_RES_Ct_Wrong) Then
                        RetData.Reagents.OKOminus(i) = CreateReagentEndResult(Reagent, Res1AvailableValues.Error_Contamination, True, GradeIn, GradeOut, i)
                    Else
                        RetData.Reagents.OKOminus(i) = CreateReagentEndResult(Reagent, i)
                    End If
                Next

            End With
        End If
        '*****************************************************************************
        '
        'Отбраковка реагентных лунок KPlus
        '
        '*****************************************************************************
        If Not FilteredRunResults.Reagents.Kplus Is Nothing Then
            ' Kplus uses the opposite expectation to Kminus: each channel must show a Ct, within
            ' its limits, for the well to pass.
            With FilteredRunResults.Reagents.Kplus
                RetData.Reagents.Kplus = New EndResultData(.Length - 1) {}

                For i = 0 To .Length - 1

                    Reagent = FilteredRunResults.Reagents.Kplus(i)
                    ' Kplus failures are suffixed with FailureNeg rather than FailurePos.
                    Dim Failure As String = SerieValues.FailureNeg
                    GradeIn = ""
                    GradeOut = ""
                    Reagent_VKO_Ct_Wrong = False
                    Reagent_RES_Ct_Wrong = False
                    For Each Point As PointData In FilteredRunResults.Reagents.Kplus(i).All.Values
                        If Not Point Is Nothing Then
                            For Each C As ChannelData In Point.All.Values
                                If Not C Is Nothing Then
                                    If C.Info.IsVko Then
                                        'Если КТ ВКО - вакцин-контрольного образца больше указанного – реагентные лунки признаются недействительными
                                        If GetIntervalPoint(C, SerieValues.CtVKO) > 2 Then
                                            ' Reached when the VKO code is 3 or 4, that is, when
                                            ' the VKO Ct is above CtVKO or there is none. A VKO Ct
                                            ' equal to CtVKO still passes.
                                            Reagent_VKO_Ct_Wrong = True
                                            Apnd(GradeIn, SerieValues.VkoNameEng, Failure)
                                            Apnd(GradeOut, SerieValues.VkoNameRus, Failure)

                                        End If
                                    Else
                                        'Если полученные значения Сt перед обследуемыми образцами отличаются от НД, то подставляется ошибка отрицательного (для К-) или положительного (для К+) ответа в зависимости от того, для какой пробирки контроль неверен

                                        If Not (GetIntervalPoint(C, SerieValues, "CtMin", "CtMax") <= 2) Then
                                            ' The result-channel test fails only for code 3 (Ct
                                            ' above CtMax) and code 4 (no Ct). Codes 1 and 2 pass,
                                            ' and so does -1, which GetIntervalPoint returns when
                                            ' either limit is 0. With CtMin 30 and CtMax 35, a
                                            ' Kplus channel at Ct 20 or 33 passes, and one at 37
                                            ' fails.
                                            Reagent_RES_Ct_Wrong = True

                                            ' ChannelBinding1 goes into the English text and
                                            ' ChannelBinding2 into the Russian one, mirroring the
                                            ' VKO names used above.
                                            Apnd(GradeIn, C.Info.ChannelBinding1, Failure)
                                            Apnd(GradeOut, C.Info.ChannelBinding2, Failure)
                                        End If

                                    End If

                                End If
                            Next

                        End If
                    Next
                    ' A failed Kplus well is reported as Error_Failure, not Error_Contamination,
                    ' in both tests with IsError True.
                    If (Reagent_VKO_Ct_Wrong Or Reagent_RES_Ct_Wrong) Then
                        RetData.Reagents.Kplus(i) = CreateReagentEndResult(Reagent, Res1AvailableValues.Error_Failure, True, GradeIn, GradeOut, i)
                    Else
                        RetData.Reagents.Kplus(i) = CreateReagentEndResult(Reagent, i)
                    End If
                Next

            End With
        End If
        '*****************************************************************************
        '
        'определяем самостоятельно или в комбинации с другими видами отрицательных ВКО положительные ВКО
        '
        '*****************************************************************************
        RetData.Samples = New EndResultData(FilteredRunResults.Samples.Length - 1) {}
        ' SampleVKOError and the two group codes are reset for each sample. A group code of 0
        ' means no channel of that test was found in the sample.
        Dim SampleVKOError As Boolean = False

        Dim GrCtRes_1 As Integer = 0
        Dim GrCtRes_2 As Integer = 0
        ' j, declared before the no-data scan, is reused here as the sample index and runs over
        ' every filtered sample.
        For j = 0 To FilteredRunResults.Samples.Length - 1
            ' The sample's result starts from CreateEndResult, which fills its per-channel Ct
            ' reports. Res1 and Res2 hold only default values unless the grading lines below
            ' assign them.
            RetData.Samples(j) = CreateEndResult(FilteredRunResults.Samples(j))
            GrCtRes_1 = 0
            GrCtRes_2 = 0
            SampleVKOError = False
            For Each Point In FilteredRunResults.Samples(j).All.Values
                If Not Point Is Nothing Then
                    For Each C As ChannelData In Point.All.Values
                        If Not C Is Nothing Then
                            ' VKO channels feed only SampleVKOError; every other channel is routed
                            ' to a group by its TestDetecting value.
                            If C.Info.IsVko Then
                                ' The VKO check fails when there is no Ct or it is above CtVKO.
                                ' When a sample has several VKO channels, the last one enumerated
                                ' decides, because the flag is assigned, not combined.
                                SampleVKOError = InfinityCheck(C) Or C.Ct > SerieValues.CtVKO
                            Else
                                ' Only TestDetecting values that are exactly "Res1" or "Res2" are
                                ' graded; a channel with any other value is ignored. If two
                                ' channels of a sample detect the same test, the one enumerated
                                ' last sets the code.
                                If C.Info.TestDetecting = "Res1" Then
                                    'определяем, какой из случаев имеет место для образца ОИ по группе каналов FAM, HEX  или JOE посредством присвоения ей значения 1, 2 или 3, в зависимости от:
                                    'где Ct min и Ct max  - подгоночные значения step2 и step3 из аналитических значений серий (CtMin, CtMax);
                                    GrCtRes_1 = CInt(GetIntervalPoint(C, SerieValues, "CtMin", "CtMax"))
                                End If
                                ' CInt turns GetIntervalPoint's Double code into one of 1, 2, 3, 4
                                ' or -1 for the comparisons below.
                                If C.Info.TestDetecting = "Res2" Then
                                    'определяем, какой из случаев имеет место для образца ОИ по группе каналов R6G или TxRed посредством присвоения ей значения 1, 2 или 3, в зависимости от:
                                    'где Ct min и Ct max  - подгоночные значения step2 и step3 из аналитических значений серий (CtMin, CtMax);
                                    GrCtRes_2 = CInt(GetIntervalPoint(C, SerieValues, "CtMin", "CtMax"))
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            'если анализ одной пробы ОИ только по 1-му каналу FAM, то статус пробы ОИ определяется следующим образом:
            'если Ct min< Сt ОИ ≤Ct max, то на панели “Результаты” в соответствующего виде таблице значение в колонке ”FAM (Vul U)”  для соответствующей пробы ОИ (пробирки) подставляется ответ Ответ “необходимо перевзять пробу”;
            'если Сt ОИ > Ct max, то на панели “Результаты” в соответствующего виде таблице значение в колонке ”FAM (Vul U)”  для соответствующей пробы ОИ (пробирки) подставляется ответ “отрицательный”.
            '5.1.10.3
            If GrCtRes_1 = 1 Then RetData.Samples(j).Res1.Result = Res1AvailableValues.Positive
            ' Code 1 (Ct at or below CtMin) gives Positive. Code 2 (Ct between the limits) gives
            ' Controversial, with IsError True and the reorder comment in both languages.
            If GrCtRes_1 = 2 Then
                RetData.Samples(j).Res1.Result = Res1AvailableValues.Controversial
                RetData.Samples(j).Res1.IsError = True
                RetData.Samples(j).Res1.ErrorMessage1 = SerieValues.SampleReorderCommentEng
                RetData.Samples(j).Res1.ErrorMessage2 = SerieValues.SampleReorderCommentRus
            End If
            ' Codes 3 and 4, a late Ct or none, give Negative. Codes 0 and -1 match no branch, so
            ' Res1.Result keeps the enum's zero value, which is Positive.
            If GrCtRes_1 >= 3 Then RetData.Samples(j).Res1.Result = Res1AvailableValues.Negative

            'если анализ одной пробы ОИ только по 2-му каналу R6G, то статус пробы ОИ определяется следующим образом:
            'если Ct min< Сt ОИ ≤Ct max, то на панели “Результаты” в соответствующего виде таблице значение в колонке ”R6G (Vul -)” для соответствующей пробы ОИ (пробирки) подставляется ответ “необходимо перевзять пробу”;
            'если Сt ОИ > Ct max, то на панели “Результаты” в соответствующего виде таблице значение в колонке ”R6G (Vul -)”  для соответствующей пробы ОИ (пробирки) подставляется ответ “отрицательный”.
            If GrCtRes_2 = 1 Then RetData.Samples(j).Res2.Result = Res2AvailableValues.Positive
            ' Res2 follows the same code-to-verdict mapping as Res1 and uses the same reorder
            ' comments.
            If GrCtRes_2 = 2 Then
                RetData.Samples(j).Res2.Result = Res2AvailableValues.Controversial
                RetData.Samples(j).Res2.IsError = True
                RetData.Samples(j).Res2.ErrorMessage1 = SerieValues.SampleReorderCommentEng
                RetData.Samples(j).Res2.ErrorMessage2 = SerieValues.SampleReorderCommentRus
            End If
            ' As for Res1, codes 0 and -1 leave Res2.Result at its zero value.
            If GrCtRes_2 >= 3 Then RetData.Samples(j).Res2.Result = Res2AvailableValues.Negative

            ' The VKO error overrides only when both tests produced a non-positive code, that is,
            ' when GrCtRes_1 and GrCtRes_2 are each 2, 3 or 4. Both verdicts then become Invalid
            ' with the sample VKO comments, replacing any Controversial or Negative set above. If
            ' either code is 1, 0 or -1, the earlier verdicts stand even with a failed VKO: for
            ' example, codes 1 and 3 keep Positive and Negative.
            If SampleVKOError And (GrCtRes_1 >= 2 And GrCtRes_2 >= 2) Then
                RetData.Samples(j).Res1.Result = Res1AvailableValues.Invalid
                RetData.Samples(j).Res1.IsError = True
                RetData.Samples(j).Res1.ErrorMessage1 = SerieValues.SampleVKOCommentEng
                RetData.Samples(j).Res1.ErrorMessage2 = SerieValues.SampleVKOCommentRus

                RetData.Samples(j).Res2.Result = Res2AvailableValues.Invalid
                RetData.Samples(j).Res2.IsError = True
                RetData.Samples(j).Res2.ErrorMessage1 = SerieValues.SampleVKOCommentEng
                RetData.Samples(j).Res2.ErrorMessage2 = SerieValues.SampleVKOCommentRus
            End If

        Next

        ' The loop filled every sample slot through CreateEndResult, so no entry of Samples is
        ' Nothing here.
        Return RetData

    End Function

    ''' <summary>
    ''' Copies Res1's verdict, error flag and both messages into Res2 on the same object. The
    ''' verdict crosses enum types by its numeric value, which gives the same-named member only
    ''' while both enums keep an identical order.
    ''' </summary>
    Public Sub ReStore(ByRef Ares As EndResultData)
        Ares.Res2.Result = Ares.Res1.Result
        Ares.Res2.IsError = Ares.Res1.IsError
        Ares.Res2.ErrorMessage1 = Ares.Res1.ErrorMessage1
        Ares.Res2.ErrorMessage2 = Ares.Res1.ErrorMessage2
    End Sub

    ''' <summary>
    ''' Builds a blank EndResultData and copies each channel's Ct into its AdditionalResults,
    ''' addressed by the point's MixName and the channel's Info.Name. Both must be existing keys,
    ''' Mix1 and one of Green, Orange or Yellow, because the dictionary indexer throws
    ''' KeyNotFoundException otherwise. Writing through All updates the same objects exposed as
    ''' fields such as Mix1.Channels.Green.
    ''' </summary>
    Public Function CreateEndResult(ByVal MeasureValues As MeasureData) As EndResultData
        Dim Result As New EndResultData
        For Each point In MeasureValues.All.Values
            If Not point Is Nothing Then
                For Each C As ChannelData In point.All.Values
                    If Not C Is Nothing Then
                        Result.AdditionalResults.Mixes.All(point.MixName).Channels.All(C.Info.Name).Ct = C.Ct
                    End If
                Next
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Short form for a passing reagent well: Ok, no error and Nothing messages, which Brackets
    ''' leaves as Nothing.
    ''' </summary>
    Public Function CreateReagentEndResult(ByVal MeasureValues As MeasureData, ByVal reagent_num As Integer) As EndResultData
        Return CreateReagentEndResult(MeasureValues, Res1AvailableValues.Ok, False, Nothing, Nothing, reagent_num)
    End Function
    ''' <summary>
    ''' Gives both tests of a reagent well the same verdict, flag and messages. Result is typed as
    ''' Res1AvailableValues and is assigned to Res2.Result by numeric value, so Error_Failure stays
    ''' Error_Failure only while the two enums list their members in the same order.
    ''' </summary>
    Public Function CreateReagentEndResult(ByVal MeasureValues As MeasureData, ByVal Result As Res1AvailableValues, ByVal isError As Boolean, ByVal message1 As String, ByVal message2 As String, ByVal reagent_num As Integer) As EndResultData
        Dim EndResult As EndResultData = CreateEndResult(MeasureValues)
        EndResult.Res1.IsError = isError
        EndResult.Res1.Result = Result
        ' Brackets writes back only into the local message1 and message2 parameters, because they
        ' were passed ByVal; the caller's GradeIn and GradeOut stay unbracketed.
        EndResult.Res1.ErrorMessage1 = Brackets(message1)
        EndResult.Res1.ErrorMessage2 = Brackets(message2)
        EndResult.Res2.IsError = isError
        EndResult.Res2.Result = Result
        ' Res2 reuses the already bracketed strings instead of wrapping them again, so it never
        ' gets double parentheses.
        EndResult.Res2.ErrorMessage1 = EndResult.Res1.ErrorMessage1
        EndResult.Res2.ErrorMessage2 = EndResult.Res1.ErrorMessage2
        Return EndResult
    End Function

    ''' <summary>
    ''' Returns True if any well in the array has a channel with data. An array that is Nothing, as
    ''' an absent reagent is, counts as no data.
    ''' </summary>
    Public Function CheckCtForNotNull(ByVal repeatsMeasureData As MeasureData()) As Boolean
        If repeatsMeasureData Is Nothing Then Return False
        For Each measure As MeasureData In repeatsMeasureData
            If Me.CheckCtForNotNull(measure) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' A channel counts as data when its Ct is anything but positive infinity. This is looser than
    ''' InfinityCheck: here a Ct of 0 or negative infinity counts as data. A run whose only values
    ''' are 0 therefore passes the no-data check, while every reagent screen still treats those
    ''' channels as having no Ct.
    ''' </summary>
    Public Function CheckCtForNotNull(ByVal measureData As MeasureData) As Boolean

        For Each point As PointData In measureData.All.Values
            If Not point Is Nothing Then
                For Each Channel As ChannelData In point.All.Values
                    If Not Channel Is Nothing Then
                        If Channel.Ct <> Double.PositiveInfinity Then
                            Return True
                        End If
                    End If
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Series settings for one run, filled by Calculate from context.SerieValues. ExecuteCalculate
    ''' reads some fields directly, but reads the four CtMin and CtMax fields only through
    ''' CallByName, with names built from TestDetecting.
    ''' </summary>
    Public Class SerieData


        ''' <summary>
        ''' VKO threshold. A VKO Ct above it fails a Kplus well and sets the sample VKO error; a Ct
        ''' equal to it passes both checks.
        ''' </summary>
        Public CtVKO As Double
        Public SampleReorderCommentEng As String
        Public NoDataErrorMessageRus As String
        ''' <summary>
        ''' Lower limit for the Res1 group, read as "CtMin" + "Res1". A value of 0 makes
        ''' GetIntervalPoint return -1 for Res1 channels.
        ''' </summary>
        Public CtMinRes1 As Double
        Public NoDataErrorMessageEng As String
        Public VkoNameRus As String
        Public VkoNameEng As String
        Public SampleReorderCommentRus As String
        Public BminusVKOCommentEng As String
        Public BminusVKOCommentRus As String
        Public SampleVKOCommentRus As String
        Public SampleVKOCommentEng As String
        Public UseControlBplus As Double
        ''' <summary>
        ''' Suffix appended to each name in Kplus rejection texts; FailurePos plays the same role
        ''' for Kminus and OKOminus.
        ''' </summary>
        Public FailureNeg As String
        Public FailurePos As String
        ''' <summary>
        ''' Upper limit for Res2, read as "CtMax" + "Res2". As with the other three limits, 0 makes
        ''' that test's channels grade as -1.
        ''' </summary>
        Public CtMaxRes2 As Double
        Public CtMinRes2 As Double
        Public CtMaxRes1 As Double
    End Class
    ''' <summary>
    ''' One fluorescence channel of one mix in one well. ExecuteCalculate reads only Info and Ct
    ''' from it.
    ''' </summary>
    Public Class ChannelData

        ''' <summary>
        ''' Info supplies IsVko, TestDetecting, Name and the two ChannelBinding texts that the
        ''' grading and CreateEndResult rely on.
        ''' </summary>
        Public Info As ChannelInfo
        ''' <summary>
        ''' InfinityCheck treats positive infinity, negative infinity and 0 as "no Ct";
        ''' CheckCtForNotNull treats only positive infinity that way.
        ''' </summary>
        Public Ct As Double
        Public FluorescenceValues As Double()
        Public Threashold As Double

    End Class

    ''' <summary>
    ''' One mix of a well, holding its channels by colour name.
    ''' </summary>
    Public Class PointData

        Public MixName As String
        ''' <summary>
        ''' These fields are copied from the dictionary once, in the constructor. Later changes to
        ''' the dictionary returned by All are not reflected in them.
        ''' </summary>
        Public Orange, Yellow, Green As Calculator.ChannelData
        Private _channels As Dictionary(Of String, Calculator.ChannelData)
        Public Sub New(ByVal channels As Dictionary(Of String, Calculator.ChannelData))
            _channels = channels
            If _channels.ContainsKey("Orange") Then Orange = _channels("Orange")
            If _channels.ContainsKey("Yellow") Then Yellow = _channels("Yellow")
            If _channels.ContainsKey("Green") Then Green = _channels("Green")
        End Sub
        ''' <summary>
        ''' Returns the dictionary passed to the constructor itself, not a copy, so the grading
        ''' loops iterate the same objects Calculate built.
        ''' </summary>
        Public ReadOnly Property All() As Dictionary(Of String, Calculator.ChannelData)
            Get
                Return _channels
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One well: its mixes by name, with Mix1 also exposed as a field that is set once at
    ''' construction and stays Nothing when the dictionary lacks Mix1.
    ''' </summary>
    Public Class MeasureData

        Public Mix1 As Calculator.PointData
        Private _mixes As Dictionary(Of String, Calculator.PointData)
        Public Sub New(ByVal mixes As Dictionary(Of String, Calculator.PointData))

            _mixes = mixes
            If _mixes.ContainsKey("Mix1") Then Mix1 = _mixes("Mix1")

        End Sub
        Public ReadOnly Property All() As Dictionary(Of String, Calculator.PointData)
            Get
                Return _mixes
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A sample well: the mix data plus the patient fields that Calculate sets after construction.
    ''' </summary>
    Public Class SampleMeasureData
        Inherits MeasureData
        Public Biomaterial As E_Biomaterials
        Public Age As Double
        Public Sex As E_Sex
        Public Sub New(ByVal mixesDict As Dictionary(Of String, Calculator.PointData))
            MyBase.New(mixesDict)

        End Sub
    End Class

    ''' <summary>
    ''' Measurements per reagent control. An array left Nothing means the control was absent from
    ''' the input.
    ''' </summary>
    Public Class ReagentsData
        Public Kminus() As MeasureData
        Public Kplus() As MeasureData
        Public OKOminus() As MeasureData
    End Class

    ''' <summary>
    ''' One complete copy of a run's measurements. Reagents is created with the object, so only its
    ''' arrays can be Nothing; Calculate sets Samples.
    ''' </summary>
    Public Class RunResultsData

        Public Samples() As SampleMeasureData
        Public Reagents As New ReagentsData

    End Class

    ''' <summary>
    ''' Verdicts per reagent control, aligned by index with the filtered input arrays. An array is
    ''' Nothing when the control was absent or the run had no data.
    ''' </summary>
    Public Class ReagentsEndResultsData
        Public Kminus() As EndResultData
        Public Kplus() As EndResultData
        Public OKOminus() As EndResultData

    End Class

    ''' <summary>
    ''' Verdict of test Res1, stored alongside the flag and messages that Calculate reads from
    ''' TestResult.
    ''' </summary>
    Public Class Res1TestResult
        Inherits TestResult
        Public Result As Res1AvailableValues
    End Class
    Public Class Res2TestResult
        Inherits TestResult
        Public Result As Res2AvailableValues
    End Class

    ''' <summary>
    ''' The values are named after the exact strings Calculate matches. NotDetermined is 0, so it is
    ''' also the default.
    ''' </summary>
    Public Enum E_Biomaterials
        NotDetermined = 0
        Smear = 1
        Swab = 2
    End Enum
    ''' <summary>
    ''' Positive is the first member and therefore the zero value that an unassigned Result holds.
    ''' The order must match Res2AvailableValues, because verdicts are copied between the two types
    ''' by number.
    ''' </summary>
    Public Enum Res1AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Error_Contamination
    End Enum
    ''' <summary>
    ''' Same members in the same order as Res1AvailableValues; reordering either enum changes which
    ''' name a copied verdict gets.
    ''' </summary>
    Public Enum Res2AvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        Error_Failure
        Error_Contamination
    End Enum


    Public Class SampleChannelForMixAdditionalResultData
        Public Ct As Double
    End Class
    ''' <summary>
    ''' Green, Orange and Yellow are registered in the dictionary as the very same objects, so a Ct
    ''' written through All("Green") is read back through Green.
    ''' </summary>
    Public Class SampleChannelsForMixAdditionalResultData
        Public Green As New SampleChannelForMixAdditionalResultData
        Public Orange As New SampleChannelForMixAdditionalResultData
        Public Yellow As New SampleChannelForMixAdditionalResultData

        ''' <summary>
        ''' Field initializers run before the constructor body, so Green, Orange and Yellow already
        ''' exist when they are added. Adding another colour needs both a field and an Add call;
        ''' otherwise lookups by that name throw.
        ''' </summary>
        Private _channels As New Dictionary(Of String, SampleChannelForMixAdditionalResultData)
        Sub New()
            _channels.Add("Green", Green)
            _channels.Add("Orange", Orange)
            _channels.Add("Yellow", Yellow)
        End Sub

        Public ReadOnly Property All As Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            Get
                Return _channels
            End Get
        End Property
    End Class

    Public Class SampleMixAdditionalResultData
        Public Channels As New SampleChannelsForMixAdditionalResultData

    End Class
    ''' <summary>
    ''' Mix1 is shared between the field and the All dictionary in the same way, and it is the only
    ''' mix a result can hold.
    ''' </summary>
    Public Class SampleMixesAdditionalResultData
        Public Mix1 As New SampleMixAdditionalResultData

        Private _mixes As New Dictionary(Of String, SampleMixAdditionalResultData)
        Sub New()
            _mixes.Add("Mix1", Mix1)
        End Sub

        Public ReadOnly Property All As Dictionary(Of String, SampleMixAdditionalResultData)
            Get
                Return _mixes
            End Get
        End Property
    End Class

    Public Class SampleAdditionalResultData
        Public Mixes As New SampleMixesAdditionalResultData

    End Class
    ''' <summary>
    ''' All three parts are created with the object, so code that gets an EndResultData from
    ''' CreateEndResult can set Res1, Res2 and the Ct reports without creating them first.
    ''' </summary>
    Public Class EndResultData
        Public Res1 As New Res1TestResult
        Public Res2 As New Res2TestResult
        Public AdditionalResults As New SampleAdditionalResultData

    End Class
    ''' <summary>
    ''' Whole-run output of ExecuteCalculate. Samples stays Nothing when the run has no data;
    ''' RunComment1 then holds the English no-data text and RunComment2 the Russian one.
    ''' </summary>
    Public Class EndResultsData
        Public Samples() As EndResultData
        Public Reagents As New ReagentsEndResultsData
        Public RunStatus As E_RunStatus
        Public RunComment1 As String
        Public RunComment2 As String
    End Class

End Class
