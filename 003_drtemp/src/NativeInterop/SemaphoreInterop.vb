Namespace NativeInterop
Partial Module SemaphoreInterop

    Private Function BuildHeaderRecord(ByRef status As Byte, ByVal address As Short, ByRef data As Byte(), ByVal device As Object) As Integer
        Dim index As Short
        Dim request As Byte() = New Byte(25) {}
        Dim reply As Byte() = New Byte(25) {}
        Dim handle As Integer
        Dim mode As Byte

        If address > 495 Or address < 0 Then
            Return -81
        End If
        mode = 128
        ' Addresses above 255 do not fit the single address byte. They switch the mode byte and
        ' are sent as an offset from 256, so 300 is sent as mode 160 with offset 44.
        If address > 255 Then
            mode = 160
            address = CShort(address - 256)
        End If
        If DSXvk7RNBb(handle, device) <> 0 Then
            Return -92
        End If
        ' The request uses bytes 1 to 12: command, mode, address, a fourth field, and 8 data
        ' bytes. Byte 0 stays 0, and 13 bytes are sent.
        request(1) = 16
        request(2) = mode
        request(3) = CByte(address)
        request(4) = CByte(address)
        ' data must hold at least 8 bytes.
        For index = 0 To 7
            request(5 + index) = data(index)
        Next
        If Not LWkvXdhDUK(handle, request, 13) Then
            CloseHandle(New IntPtr(handle))
            Return -93
        End If
        If Not PvMvouoTpv(handle, reply, 2) Then
            CloseHandle(New IntPtr(handle))
            Return -94
        End If
        CloseHandle(New IntPtr(handle))
        ' A first reply byte other than 83 is rejected. Otherwise the second byte is handed back
        ' in status.
        If reply(0) <> 83 Then
            Return -83
        End If
        status = reply(1)
        Return 0
    End Function

    Public Function RunSemaphoreSequence(ByVal value As Byte, ByVal address As Integer, ByVal first As Object, ByVal second As Object, ByVal device As Object) As Integer
        Dim result As Integer
        Dim semaphore As Integer
        Dim key As Byte() = New Byte(8) {}

        If address > 495 Or address < 0 Then
            Return -81
        End If
        lOAv1ltFiV(first, second, key)
        semaphore = CInt(CreateSemaphoreA(0, 1, 1, ""))
        WaitForSingleObject(New IntPtr(semaphore), -1)
        result = FillRecordBuffer(value, CShort(address), key, device)
        ReleaseSemaphore(New IntPtr(semaphore), 1, 0)
        CloseHandle(New IntPtr(semaphore))
        Return result
    End Function

    Private Function FillRecordBuffer(ByVal value As Byte, ByVal address As Short, ByRef data As Byte(), ByVal device As Object) As Integer
        Dim index As Short
        Dim request As Byte() = New Byte(25) {}
        Dim reply As Byte() = New Byte(25) {}
        Dim handle As Integer
        Dim mode As Byte

        ' This accepts up to 511, but RunSemaphoreSequence limits callers to 495.
        If address > 511 Or address < 0 Then
            Return -81
        End If
        mode = 64
        If address > 255 Then
            mode = 96
            address = CShort(address - 256)
        End If
        If DSXvk7RNBb(handle, device) <> 0 Then
            Return -92
        End If
        request(1) = 17
        request(2) = mode
        request(3) = CByte(address)
        request(4) = value
        For index = 0 To 7
            request(5 + index) = data(index)
        Next
        If Not LWkvXdhDUK(handle, request, 13) Then
            CloseHandle(New IntPtr(handle))
            Return -93
        End If
        If Not PvMvouoTpv(handle, reply, 2) Then
            CloseHandle(New IntPtr(handle))
            Return -94
        End If
        CloseHandle(New IntPtr(handle))
        ' Only a second reply byte of 1 counts as success.
        If reply(1) <> 1 Then
            Return -82
        End If
        Return 0
    End Function

    Public Function OpenSemaphoreBuffer(ByVal first As Object, ByVal second As Object, ByVal third As Object, ByVal fourth As Object, ByVal device As Object) As Integer
        Dim result As Integer
        Dim semaphore As Integer
        Dim firstKey As Byte() = New Byte(8) {}
        Dim secondKey As Byte() = New Byte(8) {}
        Dim address As Short

        lOAv1ltFiV(first, second, firstKey)
        lOAv1ltFiV(third, fourth, secondKey)
        ' This is the 8-byte area 496 to 503, which lies outside the 0 to 495 range that the other
        ' public entry points accept. OpenSemaphoreBufferUpper uses 504 to 511.
        address = 496
        semaphore = CInt(CreateSemaphoreA(0, 1, 1, ""))
        WaitForSingleObject(New IntPtr(semaphore), -1)
        result = yQtvhA5sbT(secondKey, address, 8, firstKey, device, 0)
        ReleaseSemaphore(New IntPtr(semaphore), 1, 0)
        CloseHandle(New IntPtr(semaphore))
        Return result
    End Function

    Public Function OpenSemaphoreBufferUpper(ByVal first As Object, ByVal second As Object, ByVal third As Object, ByVal fourth As Object, ByVal device As Object) As Integer
        Dim result As Integer
        Dim semaphore As Integer
        Dim firstKey As Byte() = New Byte(8) {}
        Dim secondKey As Byte() = New Byte(8) {}
        Dim address As Short

        lOAv1ltFiV(first, second, firstKey)
        lOAv1ltFiV(third, fourth, secondKey)
        address = 504
        semaphore = CInt(CreateSemaphoreA(0, 1, 1, ""))
        WaitForSingleObject(New IntPtr(semaphore), -1)
        result = yQtvhA5sbT(secondKey, address, 8, firstKey, device, 0)
        ReleaseSemaphore(New IntPtr(semaphore), 1, 0)
        CloseHandle(New IntPtr(semaphore))
        Return result
    End Function

    Public Function ProcessRecordBlocks(ByVal text As Object, ByVal address As Short, ByVal first As Object, ByVal second As Object, ByVal device As Object) As Integer
        Dim status As Integer
        Dim key As Byte() = New Byte(8) {}
        Dim semaphore As Integer
        Dim block As Short
        Dim length As Short
        Dim endAddress As Short
        Dim remainder As Short
        Dim firstLength As Short
        Dim lastBlock As Short
        Dim blockSize As Integer
        Dim buffer As Byte()

        If address < 0 Then
            Return -81
        End If
        status = WPKbQkWuWO(device, blockSize)
        ' A reported size under 100 is replaced by 16. After subtracting 8, the usable block size
        ' is 8. A reported size of 120 gives 112.
        If blockSize < 100 Then
            blockSize = 16
        End If
        blockSize = blockSize - 8
        If status <> 0 Then
            Return status
        End If
        lOAv1ltFiV(first, second, key)
        ' lstrlenA counts bytes up to the terminator. Empty text writes nothing and returns the
        ' status from the size query.
        length = CShort(lstrlenA(CStr(text)))
        buffer = New Byte(length) {}
        RtlMoveMemory(buffer, CStr(text), length)
        endAddress = CShort(address + length)
        ' The write must end at or below 495.
        If endAddress > 495 Then
            Return -47
        End If
        semaphore = CInt(CreateSemaphoreA(0, 1, 1, ""))
        WaitForSingleObject(New IntPtr(semaphore), -1)

        ' The first pass only fills up to the next multiple of blockSize. For example, with
        ' blockSize 8, address 13 and length 20, remainder is 5 and firstLength is 3. The second
        ' pass then writes 8 bytes at 16, 8 bytes at 24, and 1 byte at 32, taken from buffer
        ' offsets 3, 11 and 19.
        remainder = CShort(address Mod blockSize)
        firstLength = CShort(blockSize - remainder)
        If firstLength > length Then
            firstLength = length
        End If
        If firstLength > 0 Then
            lastBlock = CShort(firstLength \ blockSize - 1)
            For block = 0 To lastBlock
                status = yQtvhA5sbT(buffer, CShort(address + block * blockSize), CShort(blockSize), key, device, CShort(block * blockSize))
                ' Every return after the wait releases and closes the semaphore first. The
                ' fallback call is then made without it held.
                If status <> 0 Then
                    ReleaseSemaphore(New IntPtr(semaphore), 1, 0)
                    CloseHandle(New IntPtr(semaphore))
                    Return bY6bAPIBC1cZQ9GI6ks(text, address, first, second, device)
                End If
            Next
            ' The For loop leaves block at lastBlock + 1, so this writes the bytes left over after
            ' the full blocks. With blockSize 8 and firstLength 3, lastBlock is -1, the loop body
            ' never runs, block is 0, and all 3 bytes go here.
            If firstLength - blockSize * block > 0 Then
                status = yQtvhA5sbT(buffer, CShort(address + block * blockSize), CShort(firstLength - block * blockSize), key, device, CShort(blockSize * block))
                If status <> 0 Then
                    ReleaseSemaphore(New IntPtr(semaphore), 1, 0)
                    CloseHandle(New IntPtr(semaphore))
                    Return bY6bAPIBC1cZQ9GI6ks(text, address, first, second, device)
                End If
            End If
        End If

        length = CShort(length - firstLength)
        address = CShort(address + firstLength)
        If length > 0 Then
            lastBlock = CShort(length \ blockSize - 1)
            For block = 0 To lastBlock
                status = yQtvhA5sbT(buffer, CShort(address + block * blockSize), CShort(blockSize), key, device, CShort(firstLength + block * blockSize))
                If status <> 0 Then
                    ReleaseSemaphore(New IntPtr(semaphore), 1, 0)
                    CloseHandle(New IntPtr(semaphore))
                    Return bY6bAPIBC1cZQ9GI6ks(text, address, first, second, device)
                End If
            Next
            If length - blockSize * block > 0 Then
                status = yQtvhA5sbT(buffer, CShort(address + block * blockSize), CShort(length - block * blockSize), key, device, CShort(firstLength + blockSize * block))
                If status <> 0 Then
                    ReleaseSemaphore(New IntPtr(semaphore), 1, 0)
                    CloseHandle(New IntPtr(semaphore))
                    Return bY6bAPIBC1cZQ9GI6ks(text, address, first, second, device)
                End If
            End If
        End If

        ReleaseSemaphore(New IntPtr(semaphore), 1, 0)
        CloseHandle(New IntPtr(semaphore))
        Return status
    End Function

    ''' <summary>
    ''' Asks the dongle for its report size with command byte &H21; the one reply byte is the size.
    ''' Returns 0 when it answered, -92 when the open failed, -93 or -94 when the write or read did.
    ''' </summary>
    Private Function WPKbQkWuWO(ByVal device As Object, ByRef size As Integer) As Integer
        Dim request As Byte() = New Byte(25) {}
        Dim reply As Byte() = New Byte(25) {}
        Dim handle As Integer

        If DSXvk7RNBb(handle, device) <> 0 Then
            Return -92
        End If
        request(1) = &H21
        If Not LWkvXdhDUK(handle, request, 2) Then
            CloseHandle(New IntPtr(handle))
            Return -93
        End If
        If Not PvMvouoTpv(handle, reply, 1) Then
            CloseHandle(New IntPtr(handle))
            Return -94
        End If
        CloseHandle(New IntPtr(handle))
        size = reply(0)
        Return 0
    End Function

    ''' <summary>
    ''' Writes length bytes of buffer, from offset on, at a dongle address in one request with
    ''' command byte &H12: address high and low byte, length, the 8 key bytes, then the data. Only
    ''' a second reply byte of 1 counts as success; otherwise -82.
    ''' </summary>
    Private Function yQtvhA5sbT(ByVal buffer As Byte(), ByVal address As Short, ByVal length As Short, ByVal key As Byte(), ByVal device As Object, ByVal offset As Short) As Integer
        Dim index As Short
        Dim request As Byte() = New Byte(13 + length) {}
        Dim reply As Byte() = New Byte(25) {}
        Dim handle As Integer

        If address + length > 512 Or address < 0 Then
            Return -81
        End If
        If DSXvk7RNBb(handle, device) <> 0 Then
            Return -92
        End If
        request(1) = &H12
        request(2) = CByte(address \ 256)
        request(3) = CByte(address Mod 256)
        request(4) = CByte(length)
        For index = 0 To 7
            request(5 + index) = key(index)
        Next
        For index = 0 To CShort(length - 1)
            request(13 + index) = buffer(offset + index)
        Next
        If Not LWkvXdhDUK(handle, request, 13 + length) Then
            CloseHandle(New IntPtr(handle))
            Return -93
        End If
        If Not PvMvouoTpv(handle, reply, 2) Then
            CloseHandle(New IntPtr(handle))
            Return -94
        End If
        CloseHandle(New IntPtr(handle))
        If reply(1) <> 1 Then
            Return -82
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Reads length bytes at a dongle address into data, from offset on, in one request with
    ''' command byte &H13, laid out as for a write without the data. The reply is a status byte,
    ''' 0 when done and otherwise -82, then the bytes.
    ''' </summary>
    Private Function Tmvv6p6c25(ByVal data As Byte(), ByVal address As Short, ByVal length As Short, ByVal key As Byte(), ByVal device As Object, ByVal offset As Short) As Integer
        Dim index As Short
        Dim request As Byte() = New Byte(25) {}
        Dim reply As Byte() = New Byte(length) {}
        Dim handle As Integer

        If address + length > 512 Or address < 0 Then
            Return -81
        End If
        If DSXvk7RNBb(handle, device) <> 0 Then
            Return -92
        End If
        request(1) = &H13
        request(2) = CByte(address \ 256)
        request(3) = CByte(address Mod 256)
        request(4) = CByte(length)
        For index = 0 To 7
            request(5 + index) = key(index)
        Next
        If Not LWkvXdhDUK(handle, request, 13) Then
            CloseHandle(New IntPtr(handle))
            Return -93
        End If
        If Not PvMvouoTpv(handle, reply, 1 + length) Then
            CloseHandle(New IntPtr(handle))
            Return -94
        End If
        CloseHandle(New IntPtr(handle))
        If reply(0) <> 0 Then
            Return -82
        End If
        For index = 0 To CShort(length - 1)
            data(offset + index) = reply(1 + index)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The byte-at-a-time fallback of ProcessRecordBlocks: writes the text from address on, one
    ''' byte per RunSemaphoreSequence call, and stops at the first failure, returning its code.
    ''' </summary>
    Private Function bY6bAPIBC1cZQ9GI6ks(ByVal text As Object, ByVal address As Short, ByVal first As Object, ByVal second As Object, ByVal device As Object) As Integer
        Dim index As Short
        Dim status As Integer
        Dim length As Short
        Dim buffer As Byte()

        length = CShort(lstrlenA(CStr(text)))
        buffer = New Byte(length) {}
        RtlMoveMemory(buffer, CStr(text), length)
        For index = 0 To CShort(length - 1)
            status = RunSemaphoreSequence(buffer(index), address + index, first, second, device)
            If status <> 0 Then
                Return status
            End If
        Next
        Return 0
    End Function
End Module
End Namespace
