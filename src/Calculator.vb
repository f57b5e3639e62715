''' <summary>
''' Turns one run's measured Ct values into verdicts for control repeats and samples. Calculate
''' copies the host settings into SerieData, rebuilds the source, processed and filtered
''' measurements as RunResultsData trees that hold only Mix1 with Green and Orange, and passes all
''' three to ExecuteCalculate. That method first asks CheckCtForNotNull whether any Ct exists at
''' all, returning just a NoDataError status if none does. Otherwise it judges each Kminus, Kplus,
''' Bminus and optional Bplus repeat and each sample against the SerieData limits. CreateEndResult
''' and CreateReagentEndResult build each verdict with its Cts, which Calculate maps back into
''' CalculationLib objects; nothing is kept between calls.
''' </summary>
Public Class Calculator
    Implements CalculationLib.ICalculator

#Region "ICalculator implementation"
    ''' <summary>
    ''' Converts the context into local types three times, for source, processed and filtered
    ''' values, with the same code, then runs ExecuteCalculate and maps its result back.
    ''' </summary>
    Public Function Calculate(ByVal context As CalculationLib.CalculationContext) As CalculationLib.ResultContext Implements CalculationLib.ICalculator.Calculate
        ' Each setting is copied only when its key is present. A missing number stays 0 and a
        ' missing text stays Nothing. For example, a missing CtKplusSpec leaves the limit at 0,
        ' which fails every Kplus test channel.
        Dim serie As New SerieData
        ' The ContainsKey guard keeps a missing key away from the indexer, so an absent setting is
        ' skipped rather than read. The same guard repeats for every field below. A key the host
        ' sends that is not named in this list is ignored, so a new setting needs both a SerieData
        ' field and its own line here before any rule can see it.
        If context.SerieValues.ContainsKey("CtVKO") Then serie.CtVKO = context.SerieValues("CtVKO")
        ' CtKplusSpec is the upper limit for Kplus test channels, compared with a strict
        ' greater-than. With a limit of 32, a test Ct of exactly 32 passes and 32.1 fails.
        If context.SerieValues.ContainsKey("CtKplusSpec") Then serie.CtKplusSpec = context.SerieValues("CtKplusSpec")
        ' CtKplusVKO is the matching limit for the Kplus channel whose Info has IsVko set. It uses
        ' the same strict greater-than as CtKplusSpec, so a Ct equal to the limit passes.
        If context.SerieValues.ContainsKey("CtKplusVKO") Then serie.CtKplusVKO = context.SerieValues("CtKplusVKO")
        ' SampleReorderCommentEng and its Rus pair become ErrorMessage1 and ErrorMessage2 of a
        ' Controversial sample. They are copied as given, without the parentheses that
        ' String.Format adds around reagent messages.
        If context.SerieValues.ContainsKey("SampleReorderCommentEng") Then serie.SampleReorderCommentEng = context.SerieValues("SampleReorderCommentEng")
        ' NoDataErrorMessageRus and NoDataErrorMessageEng become RunComment2 and RunComment1,
        ' which Calculate hands on as ErrorMessage2 and ErrorMessage1 of the whole run. On every
        ' other path both run messages stay Nothing, so these two texts are the only run-level
        ' messages this code ever produces.
        If context.SerieValues.ContainsKey("NoDataErrorMessageRus") Then serie.NoDataErrorMessageRus = context.SerieValues("NoDataErrorMessageRus")
        ' CtMinSpec is the lower edge for sample test channels: a Ct must be strictly above it to
        ' set any sample flag. With CtMinSpec 33, a test Ct of exactly 33 sets no flag, and a
        ' sample whose test channels are all at or below 33 ends on the Positive branch.
        If context.SerieValues.ContainsKey("CtMinSpec") Then serie.CtMinSpec = context.SerieValues("CtMinSpec")
        ' The Pos test names appear in Kminus and Bminus contamination messages, the Neg ones in
        ' Kplus and Bplus messages. Each is passed through String.Format, which formats a Nothing
        ' argument as empty text, so a missing name yields a message that reads "()" instead of
        ' failing.
        If context.SerieValues.ContainsKey("TestNameEngPos") Then serie.TestNameEngPos = context.SerieValues("TestNameEngPos")
        If context.SerieValues.ContainsKey("TestNameRusPos") Then serie.TestNameRusPos = context.SerieValues("TestNameRusPos")
        If context.SerieValues.ContainsKey("TestNameEngNeg") Then serie.TestNameEngNeg = context.SerieValues("TestNameEngNeg")
        If context.SerieValues.ContainsKey("NoDataErrorMessageEng") Then serie.NoDataErrorMessageEng = context.SerieValues("NoDataErrorMessageEng")
        ' CtBplusSpec and CtBplusVKO are read only when UseControlBplus is exactly 1. Otherwise
        ' they have no effect on any result, whatever value they hold.
        If context.SerieValues.ContainsKey("CtBplusSpec") Then serie.CtBplusSpec = context.SerieValues("CtBplusSpec")
        ' The VkoName Neg pair serves the Kplus, Bminus and Bplus messages, while the VkoName Pos
        ' pair is read only by Kminus. A Bminus message therefore combines a Pos test name with a
        ' Neg VKO name.
        If context.SerieValues.ContainsKey("VkoNameRusNeg") Then serie.VkoNameRusNeg = context.SerieValues("VkoNameRusNeg")
        If context.SerieValues.ContainsKey("VkoNameEngNeg") Then serie.VkoNameEngNeg = context.SerieValues("VkoNameEngNeg")
        If context.SerieValues.ContainsKey("CtBplusVKO") Then serie.CtBplusVKO = context.SerieValues("CtBplusVKO")
        If context.SerieValues.ContainsKey("VkoNameRusPos") Then serie.VkoNameRusPos = context.SerieValues("VkoNameRusPos")
        If context.SerieValues.ContainsKey("TestNameRusNeg") Then serie.TestNameRusNeg = context.SerieValues("TestNameRusNeg")
        If context.SerieValues.ContainsKey("VkoNameEngPos") Then serie.VkoNameEngPos = context.SerieValues("VkoNameEngPos")
        ' CtMaxSpec splits sample test Cts that are already above CtMinSpec. A Ct above CtMaxSpec
        ' sets the flag that leads to Negative, and a Ct up to and including it sets the flag that
        ' leads to Controversial. With CtMaxSpec 38, a test Ct of exactly 38 is Controversial and
        ' 38.5 is Negative.
        If context.SerieValues.ContainsKey("CtMaxSpec") Then serie.CtMaxSpec = context.SerieValues("CtMaxSpec")
        If context.SerieValues.ContainsKey("SampleReorderCommentRus") Then serie.SampleReorderCommentRus = context.SerieValues("SampleReorderCommentRus")
        ' The BminusVKOComment pair is used for two cases: a Bminus repeat and a Bplus repeat
        ' whose only flagged channel is the IsVko one. Both cases yield Ok with IsError False and
        ' this text wrapped in parentheses.
        If context.SerieValues.ContainsKey("BminusVKOCommentEng") Then serie.BminusVKOCommentEng = context.SerieValues("BminusVKOCommentEng")
        If context.SerieValues.ContainsKey("BminusVKOCommentRus") Then serie.BminusVKOCommentRus = context.SerieValues("BminusVKOCommentRus")
        ' The SampleVKOComment pair is attached only to Invalid samples. Those need both a
        ' test-channel Ct above CtMinSpec and an IsVko Ct above CtVKO in the same sample.
        If context.SerieValues.ContainsKey("SampleVKOCommentRus") Then serie.SampleVKOCommentRus = context.SerieValues("SampleVKOCommentRus")
        If context.SerieValues.ContainsKey("SampleVKOCommentEng") Then serie.SampleVKOCommentEng = context.SerieValues("SampleVKOCommentEng")
        ' Missing UseControlBplus leaves 0, which turns Bplus evaluation off.
        If context.SerieValues.ContainsKey("UseControlBplus") Then serie.UseControlBplus = context.SerieValues("UseControlBplus")

        ' The Reagents object exists from construction with all four arrays Nothing, and Samples
        ' stays Nothing until it is assigned further down. Each control type the host omits
        ' therefore stays Nothing in this structure, which is what ExecuteCalculate tests before
        ' judging a type.
        Dim SrcRunResults As New RunResultsData

        ' A reagent key that is absent, or whose list is Nothing or empty, leaves its array Nothing.
        ' ExecuteCalculate reads that as "no such control in this run" and produces no results for
        ' it.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Kminus") Then
            ' The Count > 0 test decides between Nothing and an empty array. An empty list would
            ' otherwise give a zero-length array, which ExecuteCalculate would accept and
            ' Calculate would report as a "Kminus" key holding an empty list. AndAlso keeps Count
            ' from being read when the list itself is Nothing.
            If context.SourceMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Kminus").Count > 0 Then
                ' For Each gives no index, so i tracks the slot. Repeats keep their input order.
                SrcRunResults.Reagents.Kminus = New MeasureData(context.SourceMeasuredValues.ReagentValues("Kminus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.SourceMeasuredValues.ReagentValues("Kminus")
                    ' A fresh dictionary per repeat means no two MeasureData share their mix map,
                    ' so each repeat is judged only on the channels it brought.
                    Dim points As New Dictionary(Of String, PointData)
                    ' Only "Mix1" and its "Green" and "Orange" channels are read; anything else in
                    ' the input is dropped. An item without Mix1 becomes a MeasureData with an
                    ' empty dictionary. Such an item adds no Ct to the no-data check and yields an
                    ' Ok control result with Cts of 0.
                    If item.Points.ContainsKey("Mix1") Then
                        ' Only channels found in the input get an entry. A repeat without an
                        ' Orange channel has no Orange ChannelData at all, so the judging loops
                        ' and CheckCtForNotNull never see it, while the reported Orange Ct still
                        ' comes out as 0 from the fixed result tree that every EndResultData
                        ' starts with.
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            ' A new ChannelData starts with Ct 0, Threashold 0, and no
                            ' FluorescenceValues or Info. Each assignment below overwrites a field
                            ' only when its source entry is present, so any missing entry keeps
                            ' that starting value.
                            Dim i_Green As New ChannelData
                            ' Info stays Nothing when ChannelsInfo lacks this mix or channel.
                            ' Every check in ExecuteCalculate reads Info, so ChannelsInfo must
                            ' cover every channel present in the data.
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            ' Without a "Ct" value the field keeps 0. Every check treats 0 as a
                            ' finite cycle, which is a hit for Kminus and Bminus and below any
                            ' positive limit elsewhere.
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                ' The Ct value passes through unchanged. Every later rule compares
                                ' this number directly: PositiveInfinity is treated as no Ct, and
                                ' any other value, including 0 or a negative number, counts as
                                ' present for CheckCtForNotNull.
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            ' The key is added once to a dictionary created just for this mix, so
                            ' Add never meets a duplicate key here.
                            channelData1.Add("Green", i_Green)
                        End If
                        ' The Orange branch copies the Green branch with only the channel name
                        ' changed. Because the whole channel mapping is repeated for each control
                        ' type, for samples and for all three measured sets, a change to one copy
                        ' must be made to every copy or the sets will be converted differently.
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        ' PointData keeps this dictionary itself and fills Green and Orange from
                        ' it once. MixName must be "Mix1" for the lookup in CreateEndResult.
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    ' The reagent MeasureData finds Mix1 through its own dictionary. An empty
                    ' points dictionary leaves Mix1 Nothing.
                    SrcRunResults.Reagents.Kminus(i) = New MeasureData(points)
                    ' i advances for every input item, including items without Mix1, so each array
                    ' slot receives a MeasureData. ExecuteCalculate and CheckCtForNotNull read All
                    ' on every slot without a Nothing check, and they rely on this.
                    i += 1
                Next
            End If
        End If

        ' Same mapping as the Kminus block, for the Kplus repeats.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Kplus") Then
            If context.SourceMeasuredValues.ReagentValues("Kplus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Kplus").Count > 0 Then
                ' The Kplus array length equals the input count. Three repeats give slots 0 to 2,
                ' and ExecuteCalculate later returns one Kplus verdict per slot in that same
                ' order.
                SrcRunResults.Reagents.Kplus = New MeasureData(context.SourceMeasuredValues.ReagentValues("Kplus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.SourceMeasuredValues.ReagentValues("Kplus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    ' As with Kminus, a Kplus repeat without Mix1 gets an empty MeasureData. With
                    ' no channels neither flag can be set, so that repeat is reported Ok even
                    ' though it supplied no Ct, which a Kplus repeat with a PositiveInfinity Ct
                    ' would not be.
                    SrcRunResults.Reagents.Kplus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If
        ' Same mapping, for the Bminus repeats.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Bminus") Then
            If context.SourceMeasuredValues.ReagentValues("Bminus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Bminus").Count > 0 Then
                ' Bminus slots follow the same one-slot-per-input-item rule, so the verdict for
                ' the second Bminus repeat sits at index 1 of the returned "Bminus" list.
                SrcRunResults.Reagents.Bminus = New MeasureData(context.SourceMeasuredValues.ReagentValues("Bminus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.SourceMeasuredValues.ReagentValues("Bminus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    SrcRunResults.Reagents.Bminus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If
        ' Same mapping, for the Bplus repeats. It runs regardless of UseControlBplus, since that
        ' setting is applied only in ExecuteCalculate.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Bplus") Then
            If context.SourceMeasuredValues.ReagentValues("Bplus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Bplus").Count > 0 Then
                ' With UseControlBplus 0 and a finite Ct only in a Bplus repeat, the run still
                ' avoids NoDataError, no "Bplus" list is returned, and every sample is judged as
                ' usual. The array built here therefore matters even when Bplus itself produces no
                ' verdicts.
                SrcRunResults.Reagents.Bplus = New MeasureData(context.SourceMeasuredValues.ReagentValues("Bplus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.SourceMeasuredValues.ReagentValues("Bplus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    SrcRunResults.Reagents.Bplus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If
        ' With no samples the upper bound is -1, which VB creates as an empty array. Samples is
        ' therefore never Nothing, and ExecuteCalculate can read Length.
        SrcRunResults.Samples = New SampleMeasureData(context.SourceMeasuredValues.Samples.Count - 1) {}
        ' k lives at method scope and is reused by all three sample loops, unlike the i counters,
        ' which are declared inside each reagent block and start at 0 each time.
        Dim k As Integer = 0
        For Each item In context.SourceMeasuredValues.Samples
            Dim points As New Dictionary(Of String, PointData)
            ' A sample without Mix1 gets an empty MeasureData. ExecuteCalculate then sets none of
            ' its flags and takes the final Else, so such a sample is reported Positive with Green
            ' and Orange Cts of 0. Checking that Mix1 arrives for every sample is left to the
            ' host.
            If item.Points.ContainsKey("Mix1") Then
                Dim channelData1 As New Dictionary(Of String, ChannelData)
                If item.Points("Mix1").Channels.ContainsKey("Green") Then
                    Dim i_Green As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                            i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                        End If
                    End If
                    If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                        i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                    End If
                    If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                        i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                    End If
                    If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                        i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                    End If
                    channelData1.Add("Green", i_Green)
                End If
                If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                    Dim i_Orange As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                            i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                        End If
                    End If
                    If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                        i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                    End If
                    If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                        i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                    End If
                    If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                        i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                    End If
                    channelData1.Add("Orange", i_Orange)
                End If
                Dim mixPoint As New PointData(channelData1)
                mixPoint.MixName = "Mix1"
                points.Add("Mix1", mixPoint)
            End If
            ' The constructor picks up Mix1 from points. Age, Sex and Biomaterial are set
            ' afterwards.
            SrcRunResults.Samples(k) = New SampleMeasureData(points)
            SrcRunResults.Samples(k).Age = item.Age
            SrcRunResults.Samples(k).Sex = item.Sex
            ' The input text is compared with the member names. Any other text leaves Biomaterial
            ' at NotDetermined, the zero value. Renaming a member changes which input strings
            ' match.
            If (item.Biomaterial = E_Biomaterials.NotDetermined.ToString) Then
                ' The ElseIf chain stops at its first match, and because the member names are
                ' distinct no text can match two of them. A Nothing or unlisted text matches none
                ' and leaves the zero value in place.
                SrcRunResults.Samples(k).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (item.Biomaterial = E_Biomaterials.ProstateGlandSecretion.ToString) Then
                SrcRunResults.Samples(k).Biomaterial = E_Biomaterials.ProstateGlandSecretion
            ElseIf (item.Biomaterial = E_Biomaterials.Urine.ToString) Then
                SrcRunResults.Samples(k).Biomaterial = E_Biomaterials.Urine
            ElseIf (item.Biomaterial = E_Biomaterials.Swab.ToString) Then
                SrcRunResults.Samples(k).Biomaterial = E_Biomaterials.Swab
            ElseIf (item.Biomaterial = E_Biomaterials.EyeDischarge.ToString) Then
                SrcRunResults.Samples(k).Biomaterial = E_Biomaterials.EyeDischarge
            ElseIf (item.Biomaterial = E_Biomaterials.Smear.ToString) Then
                SrcRunResults.Samples(k).Biomaterial = E_Biomaterials.Smear
            End If
            ' k advances once per sample whether or not Biomaterial matched, which keeps
            ' Samples(k) aligned with the k-th input sample.
            k += 1
        Next

        ' Same conversion as the source values, read from ProcessedMeasuredValues.
        Dim ProcessedMesRunResults As New RunResultsData

        ' Each of the three measured sets may hold different repeats and samples. Nothing here
        ' checks that their counts or orders agree, and only the filtered counts decide how many
        ' verdicts come back to the host.
        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kminus") Then
            If context.ProcessedMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Kminus").Count > 0 Then
                ProcessedMesRunResults.Reagents.Kminus = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("Kminus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.ProcessedMeasuredValues.ReagentValues("Kminus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    ' Processed repeats land at the index of their own input position, independent
                    ' of the source and filtered arrays, so index j in one set need not describe
                    ' the same repeat as index j in another.
                    ProcessedMesRunResults.Reagents.Kminus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If

        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kplus") Then
            If context.ProcessedMeasuredValues.ReagentValues("Kplus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Kplus").Count > 0 Then
                ProcessedMesRunResults.Reagents.Kplus = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("Kplus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.ProcessedMeasuredValues.ReagentValues("Kplus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    ProcessedMesRunResults.Reagents.Kplus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If
        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Bminus") Then
            If context.ProcessedMeasuredValues.ReagentValues("Bminus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Bminus").Count > 0 Then
                ProcessedMesRunResults.Reagents.Bminus = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("Bminus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.ProcessedMeasuredValues.ReagentValues("Bminus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    ProcessedMesRunResults.Reagents.Bminus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If
        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Bplus") Then
            If context.ProcessedMeasuredValues.ReagentValues("Bplus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Bplus").Count > 0 Then
                ProcessedMesRunResults.Reagents.Bplus = New MeasureData(context.ProcessedMeasuredValues.ReagentValues("Bplus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.ProcessedMeasuredValues.ReagentValues("Bplus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    ProcessedMesRunResults.Reagents.Bplus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If
        ProcessedMesRunResults.Samples = New SampleMeasureData(context.ProcessedMeasuredValues.Samples.Count - 1) {}
        ' k is shared with the source loop, so it is reset before filling the processed samples.
        k = 0
        For Each item In context.ProcessedMeasuredValues.Samples
            Dim points As New Dictionary(Of String, PointData)
            If item.Points.ContainsKey("Mix1") Then
                Dim channelData1 As New Dictionary(Of String, ChannelData)
                If item.Points("Mix1").Channels.ContainsKey("Green") Then
                    Dim i_Green As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                            i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                        End If
                    End If
                    If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                        i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                    End If
                    If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                        i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                    End If
                    If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                        i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                    End If
                    channelData1.Add("Green", i_Green)
                End If
                If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                    Dim i_Orange As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                            i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                        End If
                    End If
                    If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                        i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                    End If
                    If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                        i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                    End If
                    If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                        i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                    End If
                    channelData1.Add("Orange", i_Orange)
                End If
                Dim mixPoint As New PointData(channelData1)
                mixPoint.MixName = "Mix1"
                points.Add("Mix1", mixPoint)
            End If
            ProcessedMesRunResults.Samples(k) = New SampleMeasureData(points)
            ProcessedMesRunResults.Samples(k).Age = item.Age
            ProcessedMesRunResults.Samples(k).Sex = item.Sex
            If (item.Biomaterial = E_Biomaterials.NotDetermined.ToString) Then
                ProcessedMesRunResults.Samples(k).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (item.Biomaterial = E_Biomaterials.ProstateGlandSecretion.ToString) Then
                ProcessedMesRunResults.Samples(k).Biomaterial = E_Biomaterials.ProstateGlandSecretion
            ElseIf (item.Biomaterial = E_Biomaterials.Urine.ToString) Then
                ProcessedMesRunResults.Samples(k).Biomaterial = E_Biomaterials.Urine
            ElseIf (item.Biomaterial = E_Biomaterials.Swab.ToString) Then
                ProcessedMesRunResults.Samples(k).Biomaterial = E_Biomaterials.Swab
            ElseIf (item.Biomaterial = E_Biomaterials.EyeDischarge.ToString) Then
                ProcessedMesRunResults.Samples(k).Biomaterial = E_Biomaterials.EyeDischarge
            ElseIf (item.Biomaterial = E_Biomaterials.Smear.ToString) Then
                ProcessedMesRunResults.Samples(k).Biomaterial = E_Biomaterials.Smear
            End If
            k += 1
        Next

        ' Same conversion, read from FilteredMeasuredValues. This is the set that ExecuteCalculate
        ' judges.
        Dim FiltMesRunResults As New RunResultsData

        ' From here on the filtered reagent arrays decide which control types get verdicts. A type
        ' that is missing or empty in FilteredMeasuredValues gets none, even when the source set
        ' has repeats for it.
        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kminus") Then
            If context.FilteredMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Kminus").Count > 0 Then
                FiltMesRunResults.Reagents.Kminus = New MeasureData(context.FilteredMeasuredValues.ReagentValues("Kminus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.FilteredMeasuredValues.ReagentValues("Kminus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    ' The filtered Kminus slot index becomes the verdict index: ExecuteCalculate
                    ' writes its Kminus verdict j from filtered Kminus repeat j, and Calculate
                    ' returns them in that order.
                    FiltMesRunResults.Reagents.Kminus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If

        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kplus") Then
            If context.FilteredMeasuredValues.ReagentValues("Kplus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Kplus").Count > 0 Then
                FiltMesRunResults.Reagents.Kplus = New MeasureData(context.FilteredMeasuredValues.ReagentValues("Kplus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.FilteredMeasuredValues.ReagentValues("Kplus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    FiltMesRunResults.Reagents.Kplus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If
        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Bminus") Then
            If context.FilteredMeasuredValues.ReagentValues("Bminus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Bminus").Count > 0 Then
                FiltMesRunResults.Reagents.Bminus = New MeasureData(context.FilteredMeasuredValues.ReagentValues("Bminus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.FilteredMeasuredValues.ReagentValues("Bminus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    FiltMesRunResults.Reagents.Bminus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If
        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Bplus") Then
            If context.FilteredMeasuredValues.ReagentValues("Bplus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Bplus").Count > 0 Then
                FiltMesRunResults.Reagents.Bplus = New MeasureData(context.FilteredMeasuredValues.ReagentValues("Bplus").Count - 1) {}
                Dim i As Integer = 0
                For Each item In context.FilteredMeasuredValues.ReagentValues("Bplus")
                    Dim points As New Dictionary(Of String, PointData)
                    If item.Points.ContainsKey("Mix1") Then
                        Dim channelData1 As New Dictionary(Of String, ChannelData)
                        If item.Points("Mix1").Channels.ContainsKey("Green") Then
                            Dim i_Green As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                                    i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                                i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                                i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                                i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                            End If
                            channelData1.Add("Green", i_Green)
                        End If
                        If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                            Dim i_Orange As New ChannelData
                            If context.ChannelsInfo.ContainsKey("Mix1") Then
                                If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                                    i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                                End If
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                                i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                                i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                            End If
                            If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                                i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                            End If
                            channelData1.Add("Orange", i_Orange)
                        End If
                        Dim mixPoint As New PointData(channelData1)
                        mixPoint.MixName = "Mix1"
                        points.Add("Mix1", mixPoint)
                    End If
                    FiltMesRunResults.Reagents.Bplus(i) = New MeasureData(points)
                    i += 1
                Next
            End If
        End If
        ' The filtered sample count fixes how many sample verdicts Calculate returns. Source or
        ' processed sets with more or fewer samples do not change that number.
        FiltMesRunResults.Samples = New SampleMeasureData(context.FilteredMeasuredValues.Samples.Count - 1) {}
        ' k is reset before filling the filtered samples.
        k = 0
        For Each item In context.FilteredMeasuredValues.Samples
            Dim points As New Dictionary(Of String, PointData)
            If item.Points.ContainsKey("Mix1") Then
                Dim channelData1 As New Dictionary(Of String, ChannelData)
                If item.Points("Mix1").Channels.ContainsKey("Green") Then
                    Dim i_Green As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Green") Then
                            i_Green.Info = context.ChannelsInfo("Mix1")("Green")
                        End If
                    End If
                    If item.Points("Mix1").Channels("Green").Values.ContainsKey("Ct") Then
                        i_Green.Ct = item.Points("Mix1").Channels("Green").Values("Ct")
                    End If
                    If item.Points("Mix1").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                        i_Green.FluorescenceValues = item.Points("Mix1").Channels("Green").Values("FluorescenceValues")
                    End If
                    If item.Points("Mix1").Channels("Green").Values.ContainsKey("Threashold") Then
                        i_Green.Threashold = item.Points("Mix1").Channels("Green").Values("Threashold")
                    End If
                    channelData1.Add("Green", i_Green)
                End If
                If item.Points("Mix1").Channels.ContainsKey("Orange") Then
                    Dim i_Orange As New ChannelData
                    If context.ChannelsInfo.ContainsKey("Mix1") Then
                        If context.ChannelsInfo("Mix1").ContainsKey("Orange") Then
                            i_Orange.Info = context.ChannelsInfo("Mix1")("Orange")
                        End If
                    End If
                    If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Ct") Then
                        i_Orange.Ct = item.Points("Mix1").Channels("Orange").Values("Ct")
                    End If
                    If item.Points("Mix1").Channels("Orange").Values.ContainsKey("FluorescenceValues") Then
                        i_Orange.FluorescenceValues = item.Points("Mix1").Channels("Orange").Values("FluorescenceValues")
                    End If
                    If item.Points("Mix1").Channels("Orange").Values.ContainsKey("Threashold") Then
                        i_Orange.Threashold = item.Points("Mix1").Channels("Orange").Values("Threashold")
                    End If
                    channelData1.Add("Orange", i_Orange)
                End If
                Dim mixPoint As New PointData(channelData1)
                mixPoint.MixName = "Mix1"
                points.Add("Mix1", mixPoint)
            End If
            ' Filtered sample k is judged as EndResults.Samples(k) and comes back to the host as
            ' SamplesResults(k).
            FiltMesRunResults.Samples(k) = New SampleMeasureData(points)
            FiltMesRunResults.Samples(k).Age = item.Age
            FiltMesRunResults.Samples(k).Sex = item.Sex
            If (item.Biomaterial = E_Biomaterials.NotDetermined.ToString) Then
                FiltMesRunResults.Samples(k).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (item.Biomaterial = E_Biomaterials.ProstateGlandSecretion.ToString) Then
                FiltMesRunResults.Samples(k).Biomaterial = E_Biomaterials.ProstateGlandSecretion
            ElseIf (item.Biomaterial = E_Biomaterials.Urine.ToString) Then
                FiltMesRunResults.Samples(k).Biomaterial = E_Biomaterials.Urine
            ElseIf (item.Biomaterial = E_Biomaterials.Swab.ToString) Then
                FiltMesRunResults.Samples(k).Biomaterial = E_Biomaterials.Swab
            ElseIf (item.Biomaterial = E_Biomaterials.EyeDischarge.ToString) Then
                FiltMesRunResults.Samples(k).Biomaterial = E_Biomaterials.EyeDischarge
            ElseIf (item.Biomaterial = E_Biomaterials.Smear.ToString) Then
                FiltMesRunResults.Samples(k).Biomaterial = E_Biomaterials.Smear
            End If
            k += 1
        Next


        ' On the no-data path the reagent and sample arrays come back Nothing. Only RunStatus and
        ' the two comments are then filled.
        Dim endResults As EndResultsData = ExecuteCalculate(serie, SrcRunResults, ProcessedMesRunResults, FiltMesRunResults)
        ' The Add calls below go straight to results.ReagentResults, results.SamplesResults and
        ' the collections inside each new CalculationLib object. They rely on those constructors
        ' creating the collections, since nothing here creates them.
        Dim results As New CalculationLib.ResultContext
        ' On any run that reaches the judging stage, RunStatus is the zero value of E_RunStatus,
        ' because ExecuteCalculate assigns NoDataError only on the no-data path.
        results.RunStatus = endResults.RunStatus
        ' RunComment1 and RunComment2 are set only on the no-data path, so on a judged run both
        ' run messages are Nothing.
        results.ErrorMessage1 = endResults.RunComment1
        results.ErrorMessage2 = endResults.RunComment2
        ' A reagent entry is added only for control types that ExecuteCalculate evaluated. Each
        ' list keeps the order of the input repeats.
        If endResults.Reagents.Kminus IsNot Nothing Then

            Dim reagKminus As New List(Of CalculationLib.EndResult)()
            ' The list is registered before it is filled. An empty Kminus verdict array would
            ' still produce a "Kminus" key with an empty list, which is why the conversion step
            ' turns empty input lists into Nothing.
            results.ReagentResults.Add("Kminus", reagKminus)

            If endResults.Reagents.Kminus IsNot Nothing Then

                ' For Each over an array visits elements in index order, so list position i holds
                ' the verdict for filtered Kminus repeat i.
                For Each rr_el In endResults.Reagents.Kminus


                    Dim endRes As New CalculationLib.EndResult()
                    ' The list holds a reference, so the writes below still appear in results
                    ' after the Add.
                    reagKminus.Add(endRes)

                    ' EndResultData creates its Result object in a field initializer, so for
                    ' entries built by ExecuteCalculate this branch runs for every one of them.
                    If rr_el.Result IsNot Nothing Then
                        ' Whether a new EndResult already holds a "Result" entry depends on
                        ' CalculationLib. Both branches leave tr registered under that key before
                        ' its fields are written.
                        Dim tr As New CalculationLib.EnumTestResult
                        If endRes.TestResults.ContainsKey("Result") Then
                        tr = endRes.TestResults("Result")
                        Else
                        endRes.TestResults.Add("Result", tr)
                        End If
                        tr.ErrorMessage1 = rr_el.Result.ErrorMessage1
                        tr.ErrorMessage2 = rr_el.Result.ErrorMessage2
                        tr.IsError = rr_el.Result.IsError
                        ' Each member is written as its exact name, so the host sees
                        ' "Error_Failure" and "Error_Contamination" with the underscore.
                        Select Case rr_el.Result.Result
                            ' Kminus verdicts only ever carry Ok or Error_Contamination, so only
                            ' those two cases fire in this block. An Ok entry may still carry the
                            ' VkoName Pos messages.
                            Case ResultAvailableValues.Positive
                                tr.Result = "Positive"
                            Case ResultAvailableValues.Negative
                                tr.Result = "Negative"
                            Case ResultAvailableValues.Controversial
                                tr.Result =  "Controversial"
                            Case ResultAvailableValues.Invalid
                                tr.Result =  "Invalid"
                            Case ResultAvailableValues.Ok
                                tr.Result =  "Ok"
                            Case ResultAvailableValues.Error_Failure
                                tr.Result =  "Error_Failure"
                            Case ResultAvailableValues.Error_Contamination
                                tr.Result =  "Error_Contamination"
                        End Select

                    End If
                    ' Every entry gets Mix1 with both Green and Orange Cts, even for channels the
                    ' input lacked. Those channels report 0.
                    Dim adr1 As New CalculationLib.AdditionalResultForMix
                    endRes.AdditionalMixResults.Add("Mix1", adr1)
                    Dim adrch1 As New CalculationLib.AdditionalResultForChannel
                    adr1.ChannelResults.Add("Green", adrch1)
                    ' The ContainsKey branch matters only if AdditionalResultForChannel seeds a
                    ' "Ct" entry itself. Either way the key ends up holding the Green Ct taken
                    ' from the fixed result tree.
                    If adrch1.Results.ContainsKey("Ct") Then
                        adrch1.Results("Ct") = rr_el.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        adrch1.Results.Add("Ct", rr_el.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    ' Reassigning the local adrch1 leaves the Green object already in
                    ' ChannelResults untouched. A second object is created so that Orange gets its
                    ' own Results rather than overwriting Green's.
                    adrch1 = New CalculationLib.AdditionalResultForChannel
                    adr1.ChannelResults.Add("Orange", adrch1)
                    If adrch1.Results.ContainsKey("Ct") Then
                        adrch1.Results("Ct") = rr_el.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        adrch1.Results.Add("Ct", rr_el.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                Next
            End If
        End If

        ' Same mapping as Kminus, for Kplus.
        If endResults.Reagents.Kplus IsNot Nothing Then

            Dim reagKplus As New List(Of CalculationLib.EndResult)()
            results.ReagentResults.Add("Kplus", reagKplus)

            If endResults.Reagents.Kplus IsNot Nothing Then

                For Each rr_el In endResults.Reagents.Kplus


                    Dim endRes As New CalculationLib.EndResult()
                    reagKplus.Add(endRes)

                    If rr_el.Result IsNot Nothing Then
                        Dim tr As New CalculationLib.EnumTestResult
                        If endRes.TestResults.ContainsKey("Result") Then
                        tr = endRes.TestResults("Result")
                        Else
                        endRes.TestResults.Add("Result", tr)
                        End If
                        tr.ErrorMessage1 = rr_el.Result.ErrorMessage1
                        tr.ErrorMessage2 = rr_el.Result.ErrorMessage2
                        tr.IsError = rr_el.Result.IsError
                        ' Kplus verdicts are Ok or Error_Failure only. Error_Failure here always
                        ' comes with IsError True, including a repeat whose only failing channel
                        ' is the IsVko one.
                        Select Case rr_el.Result.Result
                            Case ResultAvailableValues.Positive
                                tr.Result = "Positive"
                            Case ResultAvailableValues.Negative
                                tr.Result =  "Negative"
                            Case ResultAvailableValues.Controversial
                                tr.Result =  "Controversial"
                            Case ResultAvailableValues.Invalid
                                tr.Result =  "Invalid"
                            Case ResultAvailableValues.Ok
                                tr.Result =  "Ok"
                            Case ResultAvailableValues.Error_Failure
                                tr.Result =  "Error_Failure"
                            Case ResultAvailableValues.Error_Contamination
                                tr.Result =  "Error_Contamination"
                        End Select

                    End If
                    Dim adr1 As New CalculationLib.AdditionalResultForMix
                    endRes.AdditionalMixResults.Add("Mix1", adr1)
                    Dim adrch1 As New CalculationLib.AdditionalResultForChannel
                    adr1.ChannelResults.Add("Green", adrch1)
                    If adrch1.Results.ContainsKey("Ct") Then
                        adrch1.Results("Ct") = rr_el.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        adrch1.Results.Add("Ct", rr_el.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    adrch1 = New CalculationLib.AdditionalResultForChannel
                    adr1.ChannelResults.Add("Orange", adrch1)
                    If adrch1.Results.ContainsKey("Ct") Then
                        adrch1.Results("Ct") = rr_el.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        adrch1.Results.Add("Ct", rr_el.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                Next
            End If
        End If

        ' Same mapping, for Bminus.
        If endResults.Reagents.Bminus IsNot Nothing Then

            Dim reagBminus As New List(Of CalculationLib.EndResult)()
            results.ReagentResults.Add("Bminus", reagBminus)

            If endResults.Reagents.Bminus IsNot Nothing Then

                For Each rr_el In endResults.Reagents.Bminus


                    Dim endRes As New CalculationLib.EndResult()
                    reagBminus.Add(endRes)

                    If rr_el.Result IsNot Nothing Then
                        Dim tr As New CalculationLib.EnumTestResult
                        If endRes.TestResults.ContainsKey("Result") Then
                        tr = endRes.TestResults("Result")
                        Else
                        endRes.TestResults.Add("Result", tr)
                        End If
                        tr.ErrorMessage1 = rr_el.Result.ErrorMessage1
                        tr.ErrorMessage2 = rr_el.Result.ErrorMessage2
                        tr.IsError = rr_el.Result.IsError
                        ' Bminus verdicts are Ok or Error_Contamination. An Ok entry here may
                        ' still carry the BminusVKOComment messages, with IsError False.
                        Select Case rr_el.Result.Result
                            Case ResultAvailableValues.Positive
                                tr.Result = "Positive"
                            Case ResultAvailableValues.Negative
                                tr.Result =  "Negative"
                            Case ResultAvailableValues.Controversial
                                tr.Result =  "Controversial"
                            Case ResultAvailableValues.Invalid
                                tr.Result =  "Invalid"
                            Case ResultAvailableValues.Ok
                                tr.Result =  "Ok"
                            Case ResultAvailableValues.Error_Failure
                                tr.Result =  "Error_Failure"
                            Case ResultAvailableValues.Error_Contamination
                                tr.Result =  "Error_Contamination"
                        End Select

                    End If
                    Dim adr1 As New CalculationLib.AdditionalResultForMix
                    endRes.AdditionalMixResults.Add("Mix1", adr1)
                    Dim adrch1 As New CalculationLib.AdditionalResultForChannel
                    adr1.ChannelResults.Add("Green", adrch1)
                    If adrch1.Results.ContainsKey("Ct") Then
                        adrch1.Results("Ct") = rr_el.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        adrch1.Results.Add("Ct", rr_el.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    adrch1 = New CalculationLib.AdditionalResultForChannel
                    adr1.ChannelResults.Add("Orange", adrch1)
                    If adrch1.Results.ContainsKey("Ct") Then
                        adrch1.Results("Ct") = rr_el.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        adrch1.Results.Add("Ct", rr_el.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                Next
            End If
        End If

        ' Absent whenever UseControlBplus is not 1, because ExecuteCalculate then leaves Bplus
        ' Nothing.
        If endResults.Reagents.Bplus IsNot Nothing Then

            Dim reagBplus As New List(Of CalculationLib.EndResult)()
            results.ReagentResults.Add("Bplus", reagBplus)

            If endResults.Reagents.Bplus IsNot Nothing Then

                For Each rr_el In endResults.Reagents.Bplus


                    Dim endRes As New CalculationLib.EndResult()
                    reagBplus.Add(endRes)

                    If rr_el.Result IsNot Nothing Then
                        Dim tr As New CalculationLib.EnumTestResult
                        If endRes.TestResults.ContainsKey("Result") Then
                        tr = endRes.TestResults("Result")
                        Else
                        endRes.TestResults.Add("Result", tr)
                        End If
                        tr.ErrorMessage1 = rr_el.Result.ErrorMessage1
                        tr.ErrorMessage2 = rr_el.Result.ErrorMessage2
                        tr.IsError = rr_el.Result.IsError
                        ' Bplus verdicts are Ok or Error_Contamination, never Error_Failure, even
                        ' though Bplus flags Cts above a limit the way Kplus does.
                        Select Case rr_el.Result.Result
                            Case ResultAvailableValues.Positive
                                tr.Result = "Positive"
                            Case ResultAvailableValues.Negative
                                tr.Result =  "Negative"
                            Case ResultAvailableValues.Controversial
                                tr.Result =  "Controversial"
                            Case ResultAvailableValues.Invalid
                                tr.Result =  "Invalid"
                            Case ResultAvailableValues.Ok
                                tr.Result =  "Ok"
                            Case ResultAvailableValues.Error_Failure
                                tr.Result =  "Error_Failure"
                            Case ResultAvailableValues.Error_Contamination
                                tr.Result =  "Error_Contamination"
                        End Select

                    End If
                    Dim adr1 As New CalculationLib.AdditionalResultForMix
                    endRes.AdditionalMixResults.Add("Mix1", adr1)
                    Dim adrch1 As New CalculationLib.AdditionalResultForChannel
                    adr1.ChannelResults.Add("Green", adrch1)
                    If adrch1.Results.ContainsKey("Ct") Then
                        adrch1.Results("Ct") = rr_el.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        adrch1.Results.Add("Ct", rr_el.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    adrch1 = New CalculationLib.AdditionalResultForChannel
                    adr1.ChannelResults.Add("Orange", adrch1)
                    If adrch1.Results.ContainsKey("Ct") Then
                        adrch1.Results("Ct") = rr_el.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                    Else
                        adrch1.Results.Add("Ct", rr_el.AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                    End If
                Next
            End If
        End If

        ' Samples are added in input order, so SamplesResults(i) belongs to the i-th sample of the
        ' context.
        If endResults.Samples IsNot Nothing Then
            ' Length comes from the filtered sample count. On the no-data path Samples is Nothing
            ' and the outer check skips the loop, so SamplesResults gets no entries.
            For i As Integer = 0 To endResults.Samples.Length - 1


                Dim endRes As New CalculationLib.EndResult()
                ' The entry is added before its fields are written, so SamplesResults(i) stays
                ' aligned with endResults.Samples(i) even when an entry gets no test result.
                results.SamplesResults.Add(endRes)

                If endResults.Samples(i).Result IsNot Nothing Then
                    Dim tr As New CalculationLib.EnumTestResult
                    If endRes.TestResults.ContainsKey("Result") Then
                    tr = endRes.TestResults("Result")
                    Else
                    endRes.TestResults.Add("Result", tr)
                    End If
                    tr.ErrorMessage1 = endResults.Samples(i).Result.ErrorMessage1
                    tr.ErrorMessage2 = endResults.Samples(i).Result.ErrorMessage2
                    tr.IsError = endResults.Samples(i).Result.IsError
                    ' Sample verdicts can be Positive, Negative, Controversial or Invalid. Only
                    ' Invalid sets IsError, and only Invalid and Controversial carry messages, so
                    ' a Positive or Negative entry reports Nothing for both.
                    Select Case endResults.Samples(i).Result.Result
                        Case ResultAvailableValues.Positive
                            tr.Result = "Positive"
                        Case ResultAvailableValues.Negative
                            tr.Result =  "Negative"
                        Case ResultAvailableValues.Controversial
                            tr.Result =  "Controversial"
                        Case ResultAvailableValues.Invalid
                            tr.Result =  "Invalid"
                        Case ResultAvailableValues.Ok
                            tr.Result =  "Ok"
                        Case ResultAvailableValues.Error_Failure
                            tr.Result =  "Error_Failure"
                        Case ResultAvailableValues.Error_Contamination
                            tr.Result =  "Error_Contamination"
                    End Select

                End If
                Dim adr1 As New CalculationLib.AdditionalResultForMix
                endRes.AdditionalMixResults.Add("Mix1", adr1)
                Dim adrch1 As New CalculationLib.AdditionalResultForChannel
                adr1.ChannelResults.Add("Green", adrch1)
                If adrch1.Results.ContainsKey("Ct") Then
                    adrch1.Results("Ct") = endResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                Else
                    adrch1.Results.Add("Ct", endResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                End If
                adrch1 = New CalculationLib.AdditionalResultForChannel
                adr1.ChannelResults.Add("Orange", adrch1)
                If adrch1.Results.ContainsKey("Ct") Then
                    adrch1.Results("Ct") = endResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Orange.Ct
                Else
                    adrch1.Results.Add("Ct", endResults.Samples(i).AdditionalResults.Mixes.Mix1.Channels.Orange.Ct)
                End If
            Next
        End If

        ' results is returned on the no-data path too, with only RunStatus and the two messages
        ' filled and both collections left as their constructors made them.
        Return results
    End Function
#End Region

#Region "Local data classes"
    ''' <summary>
    ''' NotDetermined must stay first. It is the zero value that an unmatched biomaterial text falls
    ''' back to.
    ''' </summary>
    Public Enum E_Biomaterials
        NotDetermined   '- Не определён
        ProstateGlandSecretion   '- Секрет простаты
        Urine            '- Моча
        Swab             '- Мазок
        EyeDischarge     '- Выделения из глаз
        Smear            '- Соскоб
    End Enum

    ''' <summary>
    ''' Positive must stay the first member, because a fresh ResultTestResult takes the zero value
    ''' and sample results start as Positive. Calculate maps each member to its own name in five
    ''' separate Select blocks with no Case Else. A new member needs a Case in each block, or the
    ''' output text keeps whatever EnumTestResult starts with.
    ''' </summary>
    Public Enum ResultAvailableValues
        Positive
        Negative
        Controversial
        Invalid
        Ok
        ''' <summary>
        ''' Error_Failure is used only by Kplus; Error_Contamination by Kminus, Bminus and Bplus.
        ''' Samples use Positive through Invalid, while reagents use only Ok and the two Error
        ''' members.
        ''' </summary>
        Error_Failure
        Error_Contamination
    End Enum

    ''' <summary>
    ''' Filled from settings keys with the same names. Numeric fields left unset are 0, which Kplus
    ''' and Bplus treat as a limit every Ct exceeds.
    ''' </summary>
    Public Class SerieData
        ''' <summary>
        ''' CtVKO serves two IsVko rules with the same strict greater-than: Bminus also requires a
        ''' finite Ct, samples do not. With CtVKO 35, an IsVko Ct of PositiveInfinity flags a sample
        ''' but not a Bminus repeat, and Ct 35 flags neither.
        ''' </summary>
        Public CtVKO As Double
        Public CtKplusSpec As Double
        Public CtKplusVKO As Double
        ''' <summary>
        ''' Every text field here is optional. Reagent messages wrap them with String.Format, which
        ''' formats a Nothing argument as empty text, so a missing name becomes "()" or "(, x)".
        ''' Sample and no-data messages pass Nothing straight through to the host.
        ''' </summary>
        Public SampleReorderCommentEng As String
        Public NoDataErrorMessageRus As String
        ''' <summary>
        ''' With CtMinSpec and CtMaxSpec both missing, both are 0. A sample test Ct of 25 is then
        ''' above both limits and gives Negative when no IsVko flag is set, a test Ct of
        ''' PositiveInfinity gives Negative too, and only a test Ct of 0 or below leaves the sample
        ''' Positive.
        ''' </summary>
        Public CtMinSpec As Double
        Public TestNameEngPos As String
        Public TestNameRusPos As String
        Public TestNameEngNeg As String
        Public NoDataErrorMessageEng As String
        Public CtBplusSpec As Double
        Public VkoNameRusNeg As String
        Public VkoNameEngNeg As String
        Public CtBplusVKO As Double
        Public VkoNameRusPos As String
        Public TestNameRusNeg As String
        Public VkoNameEngPos As String
        ''' <summary>
        ''' When CtMaxSpec is below CtMinSpec, the Controversial branch can never be reached. With
        ''' CtMinSpec 38 and CtMaxSpec 33, a test Ct of 36 sets no flag and gives Positive, while Ct
        ''' 40 is above both and gives Negative.
        ''' </summary>
        Public CtMaxSpec As Double
        Public SampleReorderCommentRus As String
        Public BminusVKOCommentEng As String
        Public BminusVKOCommentRus As String
        Public SampleVKOCommentRus As String
        Public SampleVKOCommentEng As String

        ''' <summary>
        ''' Compared with exactly 1. Any other value, including the default 0, skips Bplus.
        ''' </summary>
        Public UseControlBplus As Double
    End Class

    ''' <summary>
    ''' A Ct of PositiveInfinity means no Ct. A Ct of 0 means the input gave none.
    ''' </summary>
    Public Class ChannelData
        ''' <summary>
        ''' Info supplies IsVko, TestDetecting and Name to the rules. A channel whose IsVko is False
        ''' and whose TestDetecting is empty is skipped by every verdict rule, yet its Ct still
        ''' reaches the additional results through Name.
        ''' </summary>
        Public Info As CalculationLib.ChannelInfo
        Public Ct As Double
        Public FluorescenceValues As Double()
        Public Threashold As Double
    End Class

    ''' <summary>
    ''' Green and Orange are taken from the dictionary once, in the constructor. Later changes to
    ''' the dictionary show through All but not through these fields.
    ''' </summary>
    Public Class PointData
        Public MixName As String
        Public Green As ChannelData
        Public Orange As ChannelData
        ''' <summary>
        ''' _channels is the dictionary Calculate built, not a copy. The verdict loops walk it
        ''' through All, so every channel it holds is judged, not just those the Green and Orange
        ''' fields point to.
        ''' </summary>
        Private _channels As Dictionary(Of String, ChannelData)

        ''' <summary>
        ''' ExecuteCalculate, CreateEndResult and CheckCtForNotNull read channels only through All
        ''' and never through the Green and Orange fields.
        ''' </summary>
        Public ReadOnly Property All() As Dictionary(Of String, ChannelData)
            Get
                Return _channels
            End Get
        End Property

        ''' <summary>
        ''' channels must not be Nothing, because calling ContainsKey on a Nothing reference throws
        ''' NullReferenceException. Calculate always passes a dictionary, possibly empty.
        ''' </summary>
        Public Sub New(ByVal channels As Dictionary(Of String, ChannelData))
            _channels = channels
            ' Green and Orange are the same objects as the dictionary entries, not copies.
            If _channels.ContainsKey("Green") Then Green = _channels("Green")
            If _channels.ContainsKey("Orange") Then Orange = _channels("Orange")
        End Sub
    End Class

    ''' <summary>
    ''' Mix1 is taken from the dictionary once, in the constructor. All returns the dictionary
    ''' passed in, not a copy.
    ''' </summary>
    Public Class MeasureData
        Public Mix1 As PointData
        Private _mixes As Dictionary(Of String, PointData)

        Public ReadOnly Property All() As Dictionary(Of String, PointData)
            Get
                Return _mixes
            End Get
        End Property

        ''' <summary>
        ''' mixes must not be Nothing, for the same reason as in the PointData constructor. An empty
        ''' dictionary leaves Mix1 Nothing and makes All yield no mixes, so that repeat contributes
        ''' no Ct and no flag.
        ''' </summary>
        Public Sub New(ByVal mixes As Dictionary(Of String, PointData))
            _mixes = mixes
            If _mixes.ContainsKey("Mix1") Then Mix1 = _mixes("Mix1")
        End Sub
    End Class

    ''' <summary>
    ''' Adds sample-only attributes on top of MeasureData. Because it derives from MeasureData, the
    ''' single-repeat CheckCtForNotNull overload and CreateEndResult accept it without conversion.
    ''' </summary>
    Public Class SampleMeasureData
        Inherits MeasureData

        'Дополнительные данные для образцов
        Public Biomaterial As E_Biomaterials
        Public Age As Double
        Public Sex As CalculationLib.E_Sex

        Public Sub New(ByVal mixesDict As Dictionary(Of String, PointData))
            MyBase.New(mixesDict)
        End Sub
    End Class

    ''' <summary>
    ''' A Nothing array means that control type was absent or empty in the input.
    ''' </summary>
    Public Class ReagentsData
        Public Kminus As MeasureData()
        Public Kplus As MeasureData()
        Public Bminus As MeasureData()
        Public Bplus As MeasureData()
    End Class

    ''' <summary>
    ''' One instance per measured set. Reagents is created with the object, while Samples stays
    ''' Nothing until Calculate assigns an array, which it does for all three sets.
    ''' </summary>
    Public Class RunResultsData
        Public Samples As SampleMeasureData()
        Public Reagents As New ReagentsData
    End Class

    ''' <summary>
    ''' Bplus stays Nothing when UseControlBplus is not 1. All four stay Nothing on the no-data
    ''' path.
    ''' </summary>
    Public Class ReagentsEndResultsData
        Public Kminus As EndResultData()
        Public Kplus As EndResultData()
        Public Bminus As EndResultData()
        Public Bplus As EndResultData()
    End Class

    ''' <summary>
    ''' IsError, ErrorMessage1 and ErrorMessage2, written throughout this code, come from
    ''' CalculationLib.TestResult; only Result is declared here.
    ''' </summary>
    Public Class ResultTestResult
        Inherits CalculationLib.TestResult

        ''' <summary>
        ''' Holds Positive (value 0) until assigned.
        ''' </summary>
        Public Result As ResultAvailableValues
    End Class

    Public Class SampleChannelForMixAdditionalResultData
        ''' <summary>
        ''' Stays 0 when the measured data had no such channel, so a reported Ct of 0 means the
        ''' channel was absent rather than a cycle of zero.
        ''' </summary>
        Public Ct As Double
    End Class

    ''' <summary>
    ''' The Green and Orange fields are the same objects as the dictionary entries. A write through
    ''' All("Green") is therefore visible through Green. CreateEndResult writes by name through All
    ''' and Calculate reads the fields, so assigning a new object to either field would break that
    ''' link.
    ''' </summary>
    Public Class SampleChannelsForMixAdditionalResultData
        ''' <summary>
        ''' In VB, field initializers run before the remaining statements of Sub New, so Green and
        ''' Orange already exist when the constructor adds them to _channels.
        ''' </summary>
        Public Green As New SampleChannelForMixAdditionalResultData
        Public Orange As New SampleChannelForMixAdditionalResultData

        Private _channels As Dictionary(Of String, SampleChannelForMixAdditionalResultData)
        ''' <summary>
        ''' The two keys added here are the only channel names CreateEndResult can write to.
        ''' Reporting a third channel would need a field, an Add here and matching reads in
        ''' Calculate, which reads Green and Orange by field.
        ''' </summary>
        Public Sub New()
            _channels = New Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            ' Only "Green" and "Orange" exist. Any other channel name makes the lookup in
            ' CreateEndResult throw KeyNotFoundException.
            _channels.Add("Green", Green)
            _channels.Add("Orange", Orange)

        End Sub
        Public ReadOnly Property All() As Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            Get
                Return _channels

            End Get
        End Property
    End Class

    Public Class SampleMixAdditionalResultData
        Public Channels As New SampleChannelsForMixAdditionalResultData
    End Class

    Public Class SampleMixesAdditionalResultData
        ''' <summary>
        ''' Mix1 is created by its initializer before Sub New adds it, so the "Mix1" key and the
        ''' Mix1 field refer to the same object.
        ''' </summary>
        Public Mix1 As New SampleMixAdditionalResultData

        Private _mixes As Dictionary(Of String, SampleMixAdditionalResultData)
        ''' <summary>
        ''' Supporting another mix would need a field and an Add here, plus mapping code in
        ''' Calculate, since Calculate reads only the Mix1 field when building AdditionalMixResults.
        ''' </summary>
        Public Sub New()
            _mixes = New Dictionary(Of String, SampleMixAdditionalResultData)
            ' "Mix1" is the only key. A PointData whose MixName is anything else makes
            ' CreateEndResult throw KeyNotFoundException.
            _mixes.Add("Mix1", Mix1)

        End Sub
        Public ReadOnly Property All() As Dictionary(Of String, SampleMixAdditionalResultData)
            Get
                Return _mixes

            End Get
        End Property
    End Class

    Public Class SampleAdditionalResultData
        Public Mixes As New SampleMixesAdditionalResultData
    End Class

    ''' <summary>
    ''' Result always starts as a new object at Positive. AdditionalResults starts with Mix1, Green
    ''' and Orange, all at Ct 0.
    ''' </summary>
    Public Class EndResultData
        ''' <summary>
        ''' Each EndResultData gets its own result object and Ct tree, so writing the Cts or verdict
        ''' of one repeat never touches another.
        ''' </summary>
        Public Result As New ResultTestResult
        Public AdditionalResults As New SampleAdditionalResultData
    End Class

    ''' <summary>
    ''' Samples and Reagents arrays stay Nothing when the run ends with NoDataError.
    ''' </summary>
    Public Class EndResultsData
        Public Samples As EndResultData()
        Public Reagents As New ReagentsEndResultsData
        ''' <summary>
        ''' The zero value of E_RunStatus. ExecuteCalculate sets it again at the start and changes
        ''' it only for missing data.
        ''' </summary>
        Public RunStatus As CalculationLib.E_RunStatus
        ''' <summary>
        ''' RunComment1 carries NoDataErrorMessageEng and RunComment2 NoDataErrorMessageRus.
        ''' Calculate maps them to ErrorMessage1 and ErrorMessage2 in that order.
        ''' </summary>
        Public RunComment1 As String
        Public RunComment2 As String
    End Class

#End Region

#Region "Calculate methods"
    ''' <summary>
    ''' Every decision below reads FilteredRunResults. Each result array is allocated with the same
    ''' length as the matching filtered array and filled at the same index, so output order follows
    ''' input order.
    ''' </summary>
    Public Function ExecuteCalculate(ByVal SerieValues As SerieData, ByVal SrcRunResults As RunResultsData, ByVal ProcessedRunResults As RunResultsData, ByVal FilteredRunResults As RunResultsData) As EndResultsData
        ' A new EndResultsData starts with a Reagents object whose four arrays are Nothing, and
        ' with Samples Nothing. The no-data return below hands it back in exactly that state.
        Dim EndResults As New EndResultsData

#Region "Начало"

        ' The zero value of E_RunStatus. Only the no-data path gives RunStatus another value.
        EndResults.RunStatus = Nothing
        ' existCt becomes True as soon as any channel in any filtered reagent repeat or sample
        ' holds a Ct other than PositiveInfinity. A 0 left by a missing "Ct" value counts, so
        ' NoDataError needs every channel present to carry PositiveInfinity.
        Dim existCt As Boolean = False
        ' Or evaluates every call, so all four reagent arrays are scanned even after a hit. Bplus
        ' is part of this check whether or not UseControlBplus enables its evaluation.
        existCt = existCt Or CheckCtForNotNull(FilteredRunResults.Reagents.Kminus)
        ' The order of the four reagent checks does not change the outcome, since Or combines them
        ' all.
        existCt = existCt Or CheckCtForNotNull(FilteredRunResults.Reagents.Bplus)
        existCt = existCt Or CheckCtForNotNull(FilteredRunResults.Reagents.Kplus)
        existCt = existCt Or CheckCtForNotNull(FilteredRunResults.Reagents.Bminus)
        ' jj indexes the filtered samples. The condition uses And, so both sides are evaluated on
        ' each pass; neither has side effects here.
        Dim jj As Integer = 0
        ' Samples are scanned only until the first usable Ct. Samples is never Nothing here,
        ' because Calculate always allocates it, possibly empty.
        While ((jj < FilteredRunResults.Samples.Length) And (Not existCt))
            ' The single-repeat overload of CheckCtForNotNull is chosen because a
            ' SampleMeasureData is a MeasureData, not an array.
            existCt = existCt Or CheckCtForNotNull(FilteredRunResults.Samples(jj))
            jj = jj + 1
        End While

        ' When no usable Ct exists anywhere, the run ends with NoDataError and the serie's no-data
        ' messages. Reagents and Samples stay Nothing, so Calculate returns no reagent or sample
        ' results, only the run status and comments.
        If Not existCt Then
            EndResults.RunStatus = CalculationLib.E_RunStatus.NoDataError
            EndResults.RunComment1 = SerieValues.NoDataErrorMessageEng
            EndResults.RunComment2 = SerieValues.NoDataErrorMessageRus
            Return EndResults
        Else

            #End Region
        #Region "Расчет  результатов для контрольных образцов"
            'Для контрольных образцов проверяем все контрольные образцы во все каналах, где есть результат теста.
            'Если в Ct есть положительное значение - значит контаминация
            'Если в Ct нет положительного значения, но в ВКО положительное значение - появляется сообщение положительный результат в ВКО
            'Если все отрицательно - в результат пишем ОК

            If FilteredRunResults.Reagents.Kminus IsNot Nothing Then
                ' One result per Kminus repeat, in input order.
                EndResults.Reagents.Kminus = New EndResultData(FilteredRunResults.Reagents.Kminus.Length - 1) {}
                ' j walks the filtered repeats, and for each j one EndResultData is stored at the
                ' same index, so no slot of the result array is left Nothing for Calculate to
                ' read.
                For j As Integer = 0 To FilteredRunResults.Reagents.Kminus.Length - 1
                    ' The flags are reset per repeat, so each repeat is judged on its own
                    ' channels.
                    Dim ctThereIsCont As Boolean = False
                    Dim VKOThereIsCont As Boolean = False

                    ' Each repeat built by Calculate has at most one mix, Mix1, but the loop takes
                    ' every mix in the dictionary, so a hit in any channel of any mix flags the
                    ' repeat.
                    For Each pd In FilteredRunResults.Reagents.Kminus(j).All.Values
                        If pd IsNot Nothing Then
                            For Each cd In pd.All.Values
                                If cd IsNot Nothing Then
                                    ' For Kminus, any finite Ct is a hit. Channels that are
                                    ' neither IsVko nor carry TestDetecting are skipped.
                                    If cd.Ct < Double.PositiveInfinity Then
                                        ' IsVko is tested before TestDetecting, so a channel
                                        ' marked IsVko counts only for the IsVko flag even if it
                                        ' also names a test. The same precedence holds in every
                                        ' rule below.
                                        If cd.Info.IsVko Then
                                            VKOThereIsCont = True
                                        ElseIf Not String.IsNullOrEmpty(cd.Info.TestDetecting) Then
                                            ctThereIsCont = True
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' For Kminus, a test-channel hit gives Error_Contamination with the
                    ' TestName*Pos text. The VkoName*Pos text is added when the IsVko channel also
                    ' has a Ct. An IsVko hit alone gives Ok with IsError False, but still carries
                    ' the VkoName*Pos message.
                    If ctThereIsCont = True Then
                        ' When both flags are set, the two names share one message shaped like
                        ' "(test, vko)". With only the test flag, the message holds just the test
                        ' name.
                        If VKOThereIsCont = True Then
                            EndResults.Reagents.Kminus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Kminus(j), ResultAvailableValues.Error_Contamination, True, String.Format("({0}, {1})", SerieValues.TestNameEngPos, SerieValues.VkoNameEngPos), String.Format("({0}, {1})", SerieValues.TestNameRusPos, SerieValues.VkoNameRusPos))
                        Else
                            EndResults.Reagents.Kminus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Kminus(j), ResultAvailableValues.Error_Contamination, True, String.Format("({0})", SerieValues.TestNameEngPos), String.Format("({0})", SerieValues.TestNameRusPos))
                        End If
                    ElseIf VKOThereIsCont = True Then
                        EndResults.Reagents.Kminus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Kminus(j), ResultAvailableValues.Ok, False, String.Format("({0})", SerieValues.VkoNameEngPos), String.Format("({0})", SerieValues.VkoNameRusPos))
                    Else
                        ' No flags means Ok with IsError False and both messages Nothing, through
                        ' the one-argument shorthand.
                        EndResults.Reagents.Kminus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Kminus(j))
                    End If
                Next
            End If

            If FilteredRunResults.Reagents.Kplus IsNot Nothing Then
                EndResults.Reagents.Kplus = New EndResultData(FilteredRunResults.Reagents.Kplus.Length - 1) {}
                For j As Integer = 0 To FilteredRunResults.Reagents.Kplus.Length - 1
                    Dim ctThereIsCont As Boolean = False
                    Dim VKOThereIsCont As Boolean = False

                    For Each pd In FilteredRunResults.Reagents.Kplus(j).All.Values
                        If pd IsNot Nothing Then
                            For Each cd In pd.All.Values
                                If cd IsNot Nothing Then
                                    ' Kplus works the other way round: a channel fails when its Ct
                                    ' is above its limit. A missing Ct (infinity) also fails. With
                                    ' CtKplusSpec 30, Ct 28 and Ct 30 pass, while 31 and no Ct
                                    ' fail. When the setting is missing the limit is 0, so every
                                    ' Kplus test channel fails.
                                    If cd.Info.IsVko Then
                                        ' A Ct of 0, left when the input had no Ct, is not above a
                                        ' limit of 0 or more, so such a channel passes, while
                                        ' PositiveInfinity fails. With CtKplusVKO 25: Ct 24 and 0
                                        ' pass, Ct 26 and no Ct fail.
                                        If cd.Ct > SerieValues.CtKplusVKO Then VKOThereIsCont = True
                                    ElseIf Not String.IsNullOrEmpty(cd.Info.TestDetecting) Then
                                        If cd.Ct > SerieValues.CtKplusSpec Then ctThereIsCont = True
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' Every Kplus outcome except all-pass is Error_Failure with IsError True. That
                    ' includes an IsVko failure on its own. The messages use the Neg names.
                    If ctThereIsCont = True Then
                        ' The Kplus messages mirror the Kminus ones but use the Neg names, and all
                        ' three failing combinations share Error_Failure with IsError True.
                        If VKOThereIsCont = True Then
                            EndResults.Reagents.Kplus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Kplus(j), ResultAvailableValues.Error_Failure, True, String.Format("({0}, {1})", SerieValues.TestNameEngNeg, SerieValues.VkoNameEngNeg), String.Format("({0}, {1})", SerieValues.TestNameRusNeg, SerieValues.VkoNameRusNeg))
                        Else
                            EndResults.Reagents.Kplus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Kplus(j), ResultAvailableValues.Error_Failure, True, String.Format("({0})", SerieValues.TestNameEngNeg), String.Format("({0})", SerieValues.TestNameRusNeg))
                        End If
                    ElseIf VKOThereIsCont = True Then
                        EndResults.Reagents.Kplus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Kplus(j), ResultAvailableValues.Error_Failure, True, String.Format("({0})", SerieValues.VkoNameEngNeg), String.Format("({0})", SerieValues.VkoNameRusNeg))
                    Else
                        EndResults.Reagents.Kplus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Kplus(j))
                    End If
                Next
            End If

            ' Bminus repeats are judged whenever the filtered set holds them; the UseControlBplus
            ' switch has no effect on this block.
            If FilteredRunResults.Reagents.Bminus IsNot Nothing Then
                EndResults.Reagents.Bminus = New EndResultData(FilteredRunResults.Reagents.Bminus.Length - 1) {}
                For j As Integer = 0 To FilteredRunResults.Reagents.Bminus.Length - 1
                    Dim ctThereIsCont As Boolean = False
                    Dim VKOThereIsCont As Boolean = False

                    For Each pd In FilteredRunResults.Reagents.Bminus(j).All.Values
                        If pd IsNot Nothing Then
                            For Each cd In pd.All.Values
                                If cd IsNot Nothing Then
                                    If cd.Info.IsVko Then
                                        ' For Bminus, the IsVko channel counts only when its Ct is
                                        ' above CtVKO and also finite, so no Ct at all is not
                                        ' flagged. A test channel counts on any finite Ct, as for
                                        ' Kminus.
                                        If cd.Ct > SerieValues.CtVKO And cd.Ct < Double.PositiveInfinity Then VKOThereIsCont = True
                                    ElseIf Not String.IsNullOrEmpty(cd.Info.TestDetecting) Then
                                        ' A Bminus test channel passes only with PositiveInfinity,
                                        ' the no-Ct value. Any finite Ct, however late, flags the
                                        ' repeat.
                                        If cd.Ct < Double.PositiveInfinity Then ctThereIsCont = True
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' Bminus messages pair TestName*Pos with VkoName*Neg. An IsVko flag on its own
                    ' is Ok, not an error, with the BminusVKOComment text.
                    If ctThereIsCont = True Then
                        If VKOThereIsCont = True Then
                            EndResults.Reagents.Bminus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Bminus(j), ResultAvailableValues.Error_Contamination, True, String.Format("({0}, {1})", SerieValues.TestNameEngPos, SerieValues.VkoNameEngNeg), String.Format("({0}, {1})", SerieValues.TestNameRusPos, SerieValues.VkoNameRusNeg))
                        Else
                            EndResults.Reagents.Bminus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Bminus(j), ResultAvailableValues.Error_Contamination, True, String.Format("({0})", SerieValues.TestNameEngPos), String.Format("({0})", SerieValues.TestNameRusPos))
                        End If
                    ElseIf VKOThereIsCont = True Then
                        ' With only the IsVko flag, the repeat is Ok with IsError False, as for
                        ' Kminus, but the text comes from the BminusVKOComment pair instead of a
                        ' VKO name.
                        EndResults.Reagents.Bminus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Bminus(j), ResultAvailableValues.Ok, False, String.Format("({0})", SerieValues.BminusVKOCommentEng), String.Format("({0})", SerieValues.BminusVKOCommentRus))
                    Else
                        EndResults.Reagents.Bminus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Bminus(j))
                    End If
                Next
            End If

            ' Exact Double comparison: only the value 1 enables Bplus, and a missing setting gives
            ' 0. When skipped, EndResults.Reagents.Bplus stays Nothing and Calculate adds no
            ' "Bplus" entry.
            If SerieValues.UseControlBplus = 1 Then
                ' A missing or empty filtered Bplus array still leaves Bplus Nothing when
                ' UseControlBplus is 1, so no "Bplus" list is returned then either.
                If FilteredRunResults.Reagents.Bplus IsNot Nothing Then
                    EndResults.Reagents.Bplus = New EndResultData(FilteredRunResults.Reagents.Bplus.Length - 1) {}
                    For j As Integer = 0 To FilteredRunResults.Reagents.Bplus.Length - 1
                        Dim ctThereIsCont As Boolean = False
                        Dim VKOThereIsCont As Boolean = False

                        For Each pd In FilteredRunResults.Reagents.Bplus(j).All.Values
                            If pd IsNot Nothing Then
                                For Each cd In pd.All.Values
                                    If cd IsNot Nothing Then
                                        If cd.Info.IsVko Then
                                            ' Bplus uses CtBplusVKO and CtBplusSpec with the same
                                            ' rule as Kplus: a Ct above the limit, or no Ct, is a
                                            ' hit. Test-channel hits are reported as
                                            ' Error_Contamination with the Neg names. An IsVko hit
                                            ' alone is Ok with the BminusVKOComment text.
                                            If cd.Ct > SerieValues.CtBplusVKO Then VKOThereIsCont = True
                                        ElseIf Not String.IsNullOrEmpty(cd.Info.TestDetecting) Then
                                            ' With CtBplusSpec 30, test Ct 29 and 30 pass while Ct
                                            ' 31 and no Ct flag the repeat. A missing setting
                                            ' leaves the limit at 0, so every Bplus test channel
                                            ' whose Ct is above 0 is flagged.
                                            If cd.Ct > SerieValues.CtBplusSpec Then ctThereIsCont = True
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        If ctThereIsCont = True Then
                            If VKOThereIsCont = True Then
                                ' The Bplus messages are built like the Kplus ones, from the Neg
                                ' names, but carry Error_Contamination instead of Error_Failure.
                                EndResults.Reagents.Bplus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Bplus(j), ResultAvailableValues.Error_Contamination, True, String.Format("({0}, {1})", SerieValues.TestNameEngNeg, SerieValues.VkoNameEngNeg), String.Format("({0}, {1})", SerieValues.TestNameRusNeg, SerieValues.VkoNameRusNeg))
                            Else
                                EndResults.Reagents.Bplus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Bplus(j), ResultAvailableValues.Error_Contamination, True, String.Format("({0})", SerieValues.TestNameEngNeg), String.Format("({0})", SerieValues.TestNameRusNeg))
                            End If
                        ElseIf VKOThereIsCont = True Then
                            EndResults.Reagents.Bplus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Bplus(j), ResultAvailableValues.Ok, False, String.Format("({0})", SerieValues.BminusVKOCommentEng), String.Format("({0})", SerieValues.BminusVKOCommentRus))
                        Else
                            EndResults.Reagents.Bplus(j) = CreateReagentEndResult(FilteredRunResults.Reagents.Bplus(j))
                        End If
                    Next
                End If
            End If


            #End Region
        #Region "Расчет результатов для образцов"

            ' Sized from the filtered samples, so sample results line up one-to-one with the
            ' filtered input order.
            EndResults.Samples = New EndResultData(FilteredRunResults.Samples.Length - 1) {}
            ' One verdict per filtered sample. The array is empty, not Nothing, when the filtered
            ' set holds no samples, and Calculate then returns an empty SamplesResults.
            For j As Integer = 0 To FilteredRunResults.Samples.Length - 1
                ' CreateEndResult leaves Result at Positive, the first enum member and the zero
                ' value. Every branch below must overwrite it or the sample is reported as
                ' Positive.
                EndResults.Samples(j) = CreateEndResult(FilteredRunResults.Samples(j))

                ' The four flags are reset per sample. ctContaminationExist marks any test Ct
                ' above CtMinSpec, ctCriticalGreater one above CtMaxSpec, ctGreater40Exist one in
                ' between, and VKOinSamplecontaminationExist an IsVko Ct above CtVKO.
                Dim ctContaminationExist As Boolean = False
                Dim ctCriticalGreater As Boolean = False
                Dim ctGreater40Exist As Boolean = False
                Dim VKOinSamplecontaminationExist As Boolean = False

                ' As for reagents, every channel of every mix counts, and flags only move from
                ' False to True, so one channel in a range is enough no matter what the other
                ' channels hold.
                For Each pd In FilteredRunResults.Samples(j).All.Values
                    If pd IsNot Nothing Then
                        For Each cd In pd.All.Values
                            ' Channel entries built by Calculate are never Nothing. Their Info is
                            ' set whenever ChannelsInfo lists the mix and channel. This loop
                            ' relies on both, since it reads cd.Info with no Nothing check.
                            If cd.Info.IsVko Then
                                ' For samples, an IsVko Ct above CtVKO sets the flag, and a
                                ' missing Ct (infinity) also sets it. This differs from the Bminus
                                ' check, which also requires the Ct to be finite.
                                If cd.Ct > SerieValues.CtVKO Then VKOinSamplecontaminationExist = True
                            ElseIf Not String.IsNullOrEmpty(cd.Info.TestDetecting) Then
                                ' A test channel counts only when its Ct is above CtMinSpec. A Ct
                                ' equal to or below CtMinSpec sets none of the three flags.
                                ' PositiveInfinity, the no-Ct value, is above any finite limit, so
                                ' it always lands in the CtMaxSpec branch.
                                If cd.Ct > SerieValues.CtMinSpec Then
                                    ctContaminationExist = True
                                    If cd.Ct > SerieValues.CtMaxSpec Then
                                        ctCriticalGreater = True
                                    Else : ctGreater40Exist = True
                                    End If
                                End If
                            End If
                        Next
                    End If

                Next

                ' Example with CtMinSpec 33 and CtMaxSpec 38. Test Ct 25 gives Positive. Ct 36
                ' gives Controversial with the reorder comments. No Ct (infinity) gives Negative.
                ' Ct 36 together with an IsVko channel above CtVKO gives Invalid. Invalid outranks
                ' Negative, which outranks Controversial, so one channel at infinity and another
                ' at 36 gives Negative.
                If ctContaminationExist Then
                    ' The IsVko flag is consulted only inside this branch. A sample whose test Cts
                    ' are all at or below CtMinSpec is Positive even when its IsVko Ct is above
                    ' CtVKO; with CtVKO 30, IsVko Ct 35 and test Ct 20, the result is Positive.
                    If VKOinSamplecontaminationExist Then
                        EndResults.Samples(j).Result.Result = ResultAvailableValues.Invalid
                        EndResults.Samples(j).Result.IsError = True
                        EndResults.Samples(j).Result.ErrorMessage1 = SerieValues.SampleVKOCommentEng
                        EndResults.Samples(j).Result.ErrorMessage2 = SerieValues.SampleVKOCommentRus

                    ElseIf ctCriticalGreater Then
                        ' Negative sets no messages and leaves IsError as CreateEndResult left it.
                        EndResults.Samples(j).Result.Result = ResultAvailableValues.Negative
                    ElseIf ctGreater40Exist Then
                        ' Controversial also leaves IsError as CreateEndResult left it; only the
                        ' reorder messages set it apart from Negative.
                        EndResults.Samples(j).Result.Result = ResultAvailableValues.Controversial
                        EndResults.Samples(j).Result.ErrorMessage1 = SerieValues.SampleReorderCommentEng
                        EndResults.Samples(j).Result.ErrorMessage2 = SerieValues.SampleReorderCommentRus

                    End If
                Else : EndResults.Samples(j).Result.Result = ResultAvailableValues.Positive
                End If

            Next j
        End If

        #End Region

        ' On the judged path RunStatus still holds the zero value, and RunComment1 and RunComment2
        ' stay Nothing.
        Return EndResults

    End Function

    ''' <summary>
    ''' Copies every present channel's Ct into the additional results. Mixes or channels absent from
    ''' the input keep Ct 0. Result keeps its defaults: Positive, IsError unset and no messages.
    ''' </summary>
    Public Function CreateEndResult(ByVal MeasureValues As MeasureData) As EndResultData
        ' The new EndResultData already holds Result at Positive and a Mix1 tree with Green and
        ' Orange at Ct 0.
        Dim EndResult As New EndResultData
        ' Only the mixes and channels actually present are visited, so a channel missing from the
        ' input keeps its initial 0 instead of being written.
        For Each pd As PointData In MeasureValues.All.Values
            If pd IsNot Nothing Then
                For Each cd As ChannelData In pd.All.Values
                    If cd IsNot Nothing Then
                        ' Requires pd.MixName to be "Mix1", cd.Info to be set, and cd.Info.Name to
                        ' be "Green" or "Orange". These keys index fixed dictionaries. The write
                        ' goes through All into the same object that the Green or Orange field
                        ' exposes.
                        EndResult.AdditionalResults.Mixes.All(pd.MixName).Channels.All(cd.Info.Name).Ct = cd.Ct
                    End If
                Next
            End If
        Next
        ' The returned Result is left as created: the sample loop overwrites its verdict fields
        ' branch by branch, and CreateReagentEndResult sets all four of them.
        Return EndResult
    End Function

    ''' <summary>
    ''' Shorthand for a passing control: Ok, not an error, and no messages.
    ''' </summary>
    Public Function CreateReagentEndResult(ByVal MeasureValues As MeasureData) As EndResultData
        Return CreateReagentEndResult(MeasureValues, ResultAvailableValues.Ok, False, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Used for every control outcome. The Cts come from CreateEndResult and only the verdict
    ''' fields differ.
    ''' </summary>
    Public Function CreateReagentEndResult(ByVal MeasureValues As MeasureData, ByVal Result As ResultAvailableValues, ByVal isError As Boolean, ByVal message1 As String, ByVal message2 As String) As EndResultData
        ' The Cts are copied first and the verdict fields written afterwards, so the verdict
        ' writes replace every field of Result that CreateEndResult left at its default.
        Dim EndResult As EndResultData = CreateEndResult(MeasureValues)
        EndResult.Result.IsError = isError
        EndResult.Result.Result = Result
        EndResult.Result.ErrorMessage1 = message1
        EndResult.Result.ErrorMessage2 = message2
        Return EndResult
    End Function

    ''' <summary>
    ''' A Nothing array counts as having no Ct. One repeat with a usable Ct is enough for the whole
    ''' array to count.
    ''' </summary>
    Public Function CheckCtForNotNull(ByVal repeatsMeasureData As MeasureData()) As Boolean
        If repeatsMeasureData Is Nothing Then Return False
        ' Each element is passed to the single-repeat overload, which reads All on it, so every
        ' slot must hold a MeasureData, as Calculate ensures.
        For Each repeatData As MeasureData In repeatsMeasureData
            ' Returns on the first repeat with a present Ct; later repeats are not examined.
            If CheckCtForNotNull(repeatData) = True Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A Ct of PositiveInfinity means no Ct was found. Any other value counts as present, including
    ''' the 0 left when the input had no "Ct" value.
    ''' </summary>
    Public Function CheckCtForNotNull(ByVal measureData As MeasureData) As Boolean
        'Существует хоть одно не пустое значение Ct
        For Each pd In measureData.All.Values
            ' Mixes and channels that are Nothing are skipped, and an empty dictionary gives
            ' False.
            If pd IsNot Nothing Then
                For Each cd In pd.All.Values
                    If cd IsNot Nothing Then
                        ' Only an exact PositiveInfinity means no Ct. NaN and NegativeInfinity
                        ' compare as different from it and count as present, as does 0.
                        If cd.Ct <> Double.PositiveInfinity Then Return True
                    End If
                Next
            End If
        Next
        Return False
    End Function

#End Region
End Class
