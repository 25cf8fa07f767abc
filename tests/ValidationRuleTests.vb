''' <summary>FunPriFrmValidateXML, FunPriFrmValidateXMLVol and FunPriFrmValidateXMLRefRanges on a valid test with one value changed.</summary>
Public Class ValidationRuleTests
    ''' <summary>
    ''' Builds a valid test named RULA with reagent code 31, changes one cell, and runs one private
    ''' validator on the main window. The return is an empty string when the validator accepts, and
    ''' otherwise the panel's only line; Single throws if there is not exactly one. Check runs after
    ''' validation inside the same UI callback, so it sees any values the validator repaired in the
    ''' DataSet.
    ''' </summary>
    Private Shared Function Validate(ByVal Method As String, ByVal Table As String, ByVal Column As String, ByVal Value As String, Optional ByVal Check As Action(Of DataSet) = Nothing,
                                     Optional ByVal Reagents As Byte = 2, Optional ByVal Prepare As Action(Of DataSet) = Nothing) As String
        Dim Parameters As DataSet = NewTest("RULA", 31)
        Parameters.Tables(Table).Rows(0)(Column) = Value
        If Prepare IsNot Nothing Then Prepare(Parameters)
        Dim Message As String = ""
        Ui.WithMainWindow(Sub(f)
                              ' The private current-test name is set by reflection, which is why
                              ' every expected message starts with "RULA :".
                              GetType(FrmLoadDefaultPara).GetField("strCurrUpldTest", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(f, "RULA")
                              ' The reference range validator takes only the DataSet; the other
                              ' two also take the reagent count.
                              Dim Valid As Boolean = If(Method = "FunPriFrmValidateXMLRefRanges", CBool(Ui.CallPrivate(f, Method, Parameters)), CBool(Ui.CallPrivate(f, Method, Parameters, Reagents)))
                              Message = If(Valid, "", Ui.Panel(f).Single())
                              If Check IsNot Nothing Then Check(Parameters)
                          End Sub)
        Return Message
    End Function

    <Theory>
    <InlineData("TestName", "LONGER")>
    <InlineData("TestName", "SI")>
    <InlineData("ReagentsUsed", "3")>
    <InlineData("MethodCode", "2.0")>
    <InlineData("Wavelength2", "999")>
    Public Sub ValidateXML_RejectsTheField(ByVal Column As String, ByVal Value As String)
        ' The column name is appended straight after "field" with no space, e.g. "...for
        ' fieldTestName".
        Assert.Equal("RULA :  UPLOAD TEST Invalid data /data missing for field" & Column, Validate("FunPriFrmValidateXML", "T", Column, Value))
    End Sub

    <Theory>
    <InlineData("M2Start", "10", "ReagentsUsed")>
    <InlineData("M1End", "16", "MethodCode")>
    <InlineData("M2End", "0", "Measurement Points")>
    Public Sub ValidateXML_RejectsMeasurementPoints(ByVal Column As String, ByVal Value As String, ByVal Field As String)
        ' A bad measurement point can be reported under another field: M2Start 10 as ReagentsUsed,
        ' M1End 16 as MethodCode and M2End 0 as Measurement Points.
        Assert.Equal("RULA :  UPLOAD TEST Invalid data /data missing for field" & Field, Validate("FunPriFrmValidateXML", "T", Column, Value))
    End Sub

    <Fact>
    Public Sub ValidateXML_RepairsValuesOutOfTheirRange()
        Dim Row As DataRow = Nothing
        ' A replicate count of 50 is accepted without a message but reset to 1 in the row.
        Assert.Equal("", Validate("FunPriFrmValidateXML", "T", "TestReplicates", "50", Sub(d) Row = d.Tables("T").Rows(0)))
        Assert.Equal("1", Row("TestReplicates"))
        ' Each triple is column, input and expected repaired value; for example AutoRerun "true"
        ' becomes "1" and an empty TestHostName becomes the test name.
        For Each Repair As String() In {New String() {"ProzoneValue", "abc", "0"}, New String() {"CoefficientA", "0", "1"}, New String() {"AutoRerun", "true", "1"},
                                          New String() {"Wavelength2", "340", "0"}, New String() {"CurveCode", "9", "1"}, New String() {"TestHostName", "", "RULA"}}
            Assert.Equal("", Validate("FunPriFrmValidateXML", "T", Repair(0), Repair(1), Sub(d) Row = d.Tables("T").Rows(0)))
            Assert.Equal(Repair(2), Row(Repair(0)).ToString())
        Next
        ' An out-of-range TechnicalMax of 5 resets both limits to 0, not just the one given.
        Assert.Equal("", Validate("FunPriFrmValidateXML", "T", "TechnicalMax", "5", Sub(d) Row = d.Tables("T").Rows(0)))
        Assert.Equal({"0", "0"}, {Row("TechnicalMin").ToString(), Row("TechnicalMax").ToString()})
        ' With CurveCode prepared as 3, OnlineCalib "TRUE" is repaired to 0 and not kept.
        Assert.Equal("", Validate("FunPriFrmValidateXML", "T", "OnlineCalib", "TRUE", Sub(d) Row = d.Tables("T").Rows(0), Prepare:=Sub(d) d.Tables("T").Rows(0)("CurveCode") = "3"))
        Assert.Equal("0", Row("OnlineCalib").ToString())
    End Sub

    <Theory>
    <InlineData("SampleVolumeNormal", "3", "SampleVolumeNormal")>
    <InlineData("SampleVolumeIncre", "-1.0", "SampleVolumeIncre")>
    <InlineData("SampleVolumeDecre", "4.0", "SampleVolumeDecrease")>
    <InlineData("SampleVolumeIncre", "40.0", "DilRatioIncrease")>
    <InlineData("Reagent1Volume", "400", "Reagent1Volume")>
    <InlineData("Reagent1Volume", "20", "Total Reaction Volume")>
    <InlineData("DiluentRatioNormal", "200", "DiluentRatioNormal")>
    <InlineData("Reagent3Volume", "160", "Reagent3Volume", 3)>
    Public Sub ValidateXMLVol_RejectsTheVolume(ByVal Column As String, ByVal Value As String, ByVal Field As String, Optional ByVal Reagents As Byte = 2)
        ' The message name can differ from the column: SampleVolumeDecre reports
        ' SampleVolumeDecrease, and a 40.0 increase reports DilRatioIncrease. Reagent1Volume 20
        ' fails on total reaction volume, and the last case passes 3 reagents so that
        ' Reagent3Volume is checked.
        Assert.Equal("RULA : Upload Test is Terminated.Invalid Data - " & Field, Validate("FunPriFrmValidateXMLVol", "TV", Column, Value, Reagents:=Reagents))
    End Sub

    <Fact>
    Public Sub ValidateXMLVol_RepairsStirrerSpeedsAndFlags()
        Dim Row As DataRow = Nothing
        ' Stirrer speed 7 is repaired to 1, and the same pass leaves DilForCalib and
        ' Reagent4Volume as 0.
        Assert.Equal("", Validate("FunPriFrmValidateXMLVol", "TV", "R1StirrerSpeed", "7", Sub(d) Row = d.Tables("TV").Rows(0)))
        Assert.Equal({"1", "0", "0"}, {Row("R1StirrerSpeed").ToString(), Row("DilForCalib").ToString(), Row("Reagent4Volume").ToString()})
        ' The flag text "TRUE" is stored as 1.
        Assert.Equal("", Validate("FunPriFrmValidateXMLVol", "TV", "DilForCalib", "TRUE", Sub(d) Row = d.Tables("TV").Rows(0)))
        Assert.Equal("1", Row("DilForCalib").ToString())
    End Sub

    <Theory>
    <InlineData("SampleTypeCode", "7", "RULA : SampleTypeCode is Invalid")>
    <InlineData("Gender", "", "RULA : Gender is Invalid")>
    <InlineData("Gender", "9", "")>
    Public Sub ValidateXMLRefRanges_ChecksSampleTypeAndGender(ByVal Column As String, ByVal Value As String, ByVal Message As String)
        ' An empty expected message means the row is accepted, as with Gender 9.
        Assert.Equal(Message, Validate("FunPriFrmValidateXMLRefRanges", "TR", Column, Value))
    End Sub

    <Fact>
    Public Sub ValidateXMLRefRanges_AcceptsMoreThan255Rows()
        ' The original row plus 300 copies gives 301 rows, more than a Byte can count, and all
        ' must pass.
        Assert.Equal("", Validate("FunPriFrmValidateXMLRefRanges", "TR", "Gender", "0", Prepare:=Sub(d)
                                                                                                     For Copy As Integer = 1 To 300
                                                                                                         d.Tables("TR").ImportRow(d.Tables("TR").Rows(0))
                                                                                                     Next
                                                                                                 End Sub))
    End Sub
End Class
