''' <summary>No dongle is attached here: every call that reaches the device ends in -92.</summary>
Public Class SemaphoreInteropTests
    ''' <summary>
    ''' Passed as the device in every call.
    ''' </summary>
    Private Const Device As String = "\\?\hid#vid_0000&pid_0000#dongle"
    ''' <summary>
    ''' These two fixed strings are passed wherever a call takes two such strings.
    ''' </summary>
    Private Const First As String = "1A2B3C4D"
    Private Const Second As String = "5E6F7081"

    <Fact>
    Public Sub AddressesOutOfRangeAreRefusedBeforeTheDevice()
        Dim value As String = "kept"
        Assert.Equal(-81, RunSemaphoreSequence(7, 496, First, Second, Device))
        Assert.Equal(-81, RunSemaphoreSequence(7, -1, First, Second, Device))
        ' ReadStringChunks returns a Short, hence -81S, and a refused call leaves its ByRef text
        ' unchanged.
        Assert.Equal(-81S, ReadStringChunks(value, -1, 4, First, Second, Device))
        Assert.Equal(-81, ProcessRecordBlocks("text", -1, First, Second, Device))
        Assert.Equal("kept", value)
    End Sub

    <Fact>
    Public Sub WritesAndOpensEndInTheOpenFailure()
        Assert.Equal(-92, RunSemaphoreSequence(7, 495, First, Second, Device))
        Assert.Equal(-92, OpenSemaphoreBuffer(First, Second, First, Second, Device))
        Assert.Equal(-92, OpenSemaphoreBufferUpper(First, Second, First, Second, Device))
    End Sub

    <Fact>
    Public Sub BlockCallsStopWhenTheSizeQueryFails()
        Dim value As String = "kept"
        Assert.Equal(-92S, ReadStringChunks(value, 10, 40, First, Second, Device))
        Assert.Equal("kept", value)
        Assert.Equal(-92, ProcessRecordBlocks("a longer text", 13, First, Second, Device))
    End Sub

    <Fact>
    Public Sub KeyAndStatusCallsEndInTheOpenFailure()
        Dim hex As String = Nothing
        Dim number As Short = 5
        Assert.Equal(-92, ReadHeaderValue("00112233445566778899AABBCCDDEEFF", Device))
        Assert.Equal(-92, CombineBuffers(New Byte(8) {}, New Byte(8) {}, Device))
        Assert.Equal(-92, ToHexString("abc", hex, Device))
        ' hex is filled even though the device call fails, while number keeps its 5.
        Assert.NotEmpty(hex)
        Assert.Equal(-92, GetStatusCode(Device))
        Assert.Equal(-92, ReadShortValue(number, Device))
        Assert.Equal(5S, number)
    End Sub
End Class
