Imports Exa.OBERON.Devices.FiscalModule

''' <summary>
''' Each test starts from Open_Driver, so the device log read by Device_Log holds only the calls
''' made by the job under test.
''' </summary>
Public Class FiscalDataTests

    <Fact>
    Public Sub Each_Read_Fills_Fiscal_Data_From_The_Device()
        Dim Driver = Open_Driver()
        Dim Data = Driver.Fiscal_Data
        ' Clearing VAT_Rates first means the rates asserted below can only have come from these
        ' reads.
        Data.VAT_Rates.Clear()

        ' The reads run in sequence on one Fiscal_Data object, and nothing is checked until all
        ' have finished; Read_Type.ToString labels a failing assertion with the read that failed.
        For Each Read_Type In {enm_Fiscal_Data_Read.Print_TaxRates_Master, enm_Fiscal_Data_Read.Fiscal_Data_Read_Flags, enm_Fiscal_Data_Read.All, enm_Fiscal_Data_Read.All_Text, enm_Fiscal_Data_Read.Print_Position_and_Fonts}
            Assert.True(Driver.Fiscal_Data_Read(Read_Type).Result, Read_Type.ToString)
        Next

        ' Skip(1) leaves out the first entry, so entries 1 to 4 must be 20, 10, 0 and 20; entry 4
        ' is the one whose flags are checked next.
        Assert.Equal({20.0, 10, 0, 20}, Data.VAT_Rates.Skip(1).Select(Function(VAT) VAT.Rate))
        Assert.Equal(Fiscal_Data.enm_VAT_Rate_Flag.Enable_Sale_NoFiscal_NonChange, Data.VAT_Rates(4).Flags)
        Assert.Equal("GD-FP100 firmware 0.50 2026-06", Data.Firmware_Version)
        Assert.Equal({3, 1, 2, 27, 500}, {Data.Printer_Flag_Code, Data.Printer_State, Data.Printer_Mode, Data.Printer_Counter, Data.Printer_Limit})
        Assert.Equal({"GD-FP100", "GD00012345", "2.1"}, {Data.Model, Data.Serial_Number, Data.Protocol_Version})
        Assert.True(Data.Fiscal_State)
        Assert.Equal("GALTEDOR FISCAL PRINTER", Data.Device_Text)
        ' The header lines come back as one string joined with vbNewLine.
        Assert.Equal(String.Join(vbNewLine, "GARBETIA SHOP", "MAIN STREET 1", "BELGRADE", "THANK YOU"), Data.Text_Header.Header_UserSection)
        Assert.Equal({"LEFT 2", "FONT A 12x24"}, {Data.Print_Position, Data.Print_Font})
    End Sub

    <Fact>
    Public Sub Service_Information_Is_Printed_As_A_NonFiscal_Document()
        Dim Driver = Open_Driver()

        Assert.True(Driver.Fiscal_Data_Read(enm_Fiscal_Data_Read.Fiscal_Data_Read_PrintServiceInformation).Result)

        Dim Log = Device_Log()
        ' Only the last six calls are compared, so any calls the read makes before printing are
        ' not checked.
        Assert.Equal({"BeginNonFiscal|", "PrintNormal|Model: GD-FP100", "PrintNormal|Serial number: GD00012345", "PrintNormal|Protocol version: 2.1", "PrintNormal|Fiscal state: True", "EndNonFiscal|1"}, Log.Skip(Log.Length - 6))
    End Sub

    <Fact>
    Public Sub VAT_Rates_That_Differ_From_The_Device_Are_Not_In_Control_And_An_Unknown_Read_Fails()
        Dim Driver = Open_Driver()

        Assert.True(Driver.Fiscal_Data_Read(enm_Fiscal_Data_Read.Print_TaxRates_Slave18to25_IsInControl).Result)
        ' Entry 2 was read as 10, so setting it to 11 makes the driver's rates differ from the
        ' device's.
        Driver.Fiscal_Data.VAT_Rates(2).Rate = 11
        Dim Answer = Driver.Fiscal_Data_Read(enm_Fiscal_Data_Read.Print_TaxRates_Slave18to25_IsInControl)
        Assert.False(Answer.Result)
        Assert.Equal("VAT_RATES_ARE_NOT_THE_DEVICE_VAT_RATES", Answer.Description)

        ' 99 is a read type the driver does not handle, so it answers with a failed result instead
        ' of throwing.
        Answer = Driver.Fiscal_Data_Read(CType(99, enm_Fiscal_Data_Read))
        Assert.False(Answer.Result)
        Assert.Equal("TYPE_IS_NOT_IMPLEMENTED_IN_THIS_MODULE_ERROR_MESSAGE_TEMPLAT", Answer.Description)
    End Sub

    <Fact>
    Public Sub Each_Write_Sends_Its_Data()
        Dim Driver = Open_Driver()
        Driver.Fiscal_Data.Text_Header.Header_UserSection = "SHOP" & vbNewLine & "STREET"

        ' GetValues yields the write types in order of their values, and the log positions
        ' asserted below depend on that order.
        For Each Write_Type In [Enum].GetValues(GetType(enm_Fiscal_Data_Write))
            Assert.True(Driver.Fiscal_Data_Write(Write_Type).Result, Write_Type.ToString)
        Next

        Dim Log = Device_Log()
        Assert.Equal("SetCashier|\tAna", Log(0))
        ' The date and time depend on the clock, so only their form of twelve digits is checked.
        Assert.Matches("^SetDateTime\|\d{12}$", Log(1))
        Assert.Equal({"JournalStorageInfo|1", "SetLineNumbers|/line/1\t3"}, Log.Skip(2).Take(2))
        ' Each of the two header lines set above is sent with its text twice.
        Assert.Equal({"ItemCommand|/line/1\t1\tSHOP\tSHOP\t0", "SetLineNumbers|/line/12\t12", "ItemCommand|/line/1\t2\tSTREET\tSTREET\t0"}, Log.Skip(4).Take(3))
        ' A header line beyond the two that were given is sent with empty text fields.
        Assert.Equal("ItemCommand|/line/1\t4\t\t\t0", Log(10))
        ' The rates go out with two decimals, so 10 is sent as 10.00.
        Assert.Equal("FMTABLE|20.00\t10.00\t0.00\t20.00", Log.Last())
    End Sub

    <Fact>
    Public Sub Writing_Payment_Types_Is_Not_Supported()
        Dim Driver = Open_Driver()

        Dim Answer = Driver.Fiscal_Data_Write_PaymentType(Driver.Bill_PaymentType)

        Assert.False(Answer.Result)
        Assert.Equal(9150, Answer.ErrNumber)
        ' The empty log shows the write is refused before any call reaches the device.
        Assert.Empty(Device_Log())
    End Sub

End Class
