''' <summary>
''' Checks the connection life cycle through the driver's public interface. Communication_Open
''' connects with the port number and speed from the test settings, then queries FMInfo, sets the
''' cashier and checks the licence. Communication_Close and Dispose both end the log with Disconnect
''' and leave Communication_IsOpen False. A port number of 0 is refused with device error 108, using
''' the description format "Device error: code - text", and the connection stays closed.
''' </summary>
Public Class CommunicationTests

    <Fact>
    Public Sub Open_Connects_With_The_Settings_And_Close_Disconnects()
        Dim Driver = New_Driver()

        Dim Answer = Driver.Communication_Open()

        Assert.True(Answer.Result, Answer.Description)
        Assert.True(Driver.Communication_IsOpen)
        Dim Log = Device_Log()
        Assert.Equal("ConnectRS232|3|9600|2", Log(0))
        Assert.Equal("FMInfo|1", Log(1))
        Assert.Contains("SetCashier|\tAna", Log)
        Assert.Contains("CheckLicence|/ltyp/1", Log)

        Assert.True(Driver.Communication_Close().Result)
        Assert.False(Driver.Communication_IsOpen)
        Assert.Equal("Disconnect|", Device_Log().Last())
    End Sub

    <Fact>
    Public Sub Open_On_A_Wrong_Port_Is_Refused_With_108()
        Dim Driver = New_Driver()
        Driver.Communication.Port_Number = 0

        Dim Answer = Driver.Communication_Open()

        Assert.False(Answer.Result)
        Assert.Equal(108, Answer.ErrNumber)
        Assert.Equal("Device error: 108 - Cant open com port.", Answer.Description)
        Assert.False(Driver.Communication_IsOpen)
    End Sub

    <Fact>
    Public Sub Dispose_Closes_An_Open_Connection()
        Dim Driver = Open_Driver()

        CType(Driver, IDisposable).Dispose()

        Assert.False(Driver.Communication_IsOpen)
        Assert.Equal("Disconnect|", Device_Log().Last())
    End Sub

End Class
