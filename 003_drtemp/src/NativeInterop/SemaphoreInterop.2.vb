' Drives a hardware dongle opened by device path through kernel32 calls, turning hex key text into
' bytes and exchanging fixed-size requests and replies with it. Most public methods follow the
' same pattern. They open or create one named semaphore with an initial and maximum count of 1,
' and wait on it with no timeout. They then run one or more exchanges, release the semaphore and
' close its handle, so callers that share that name reach the device one at a time. Each exchange
' opens the device, fills a request buffer with a command byte at index 1, writes it, reads a
' reply and closes the handle again. Failures map to negative codes such as -92 for a failed open.
' ReadStringChunks reads in chunks and rereads byte by byte through OkpbSaxFlF when any chunk
' fails.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace NativeInterop
    Partial Friend Module SemaphoreInterop
        ''' <summary>
        ''' Copies the ANSI bytes of a String into a byte array; ToHexString uses it to get the
        ''' text's bytes with their terminator.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi)>
        Private Sub RtlMoveMemory(ByVal destination As Byte(), ByVal source As String, ByVal length As Integer)
        End Sub

        ''' <summary>
        ''' Copies bytes into the ANSI buffer marshalled for a StringBuilder; the read paths use it
        ''' to turn device bytes into a string.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi)>
        Private Sub RtlMoveMemory(ByVal destination As StringBuilder, ByVal source As Byte(), ByVal length As Integer)
        End Sub

        <DllImport("kernel32.dll", EntryPoint:="CloseHandle", CharSet:=CharSet.Ansi)>
        Private Function CloseHandle(ByVal hObject As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Because a name is passed, a later call with the same name opens the existing semaphore
        ''' rather than creating a separate one.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="CreateSemaphoreA", CharSet:=CharSet.Ansi)>
        Private Function CreateSemaphoreA(ByVal lpSemaphoreAttributes As Integer, ByVal lInitialCount As Integer, ByVal lMaximumCount As Integer, ByVal lpName As String) As IntPtr
        End Function

        ''' <summary>
        ''' A timeout of -1 is INFINITE, so callers block until the semaphore is free.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="WaitForSingleObject", CharSet:=CharSet.Ansi)>
        Private Function WaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
        End Function

        <DllImport("kernel32.dll", EntryPoint:="ReleaseSemaphore", CharSet:=CharSet.Ansi)>
        Private Function ReleaseSemaphore(ByVal hSemaphore As IntPtr, ByVal lReleaseCount As Integer, ByRef lpPreviousCount As Integer) As Integer
        End Function

        ''' <summary>
        ''' Counts the ANSI bytes before the terminating zero, without including the terminator.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="lstrlenA", CharSet:=CharSet.Ansi)>
        Public Function lstrlenA(ByVal lpString As String) As Integer
        End Function

        <DllImport("kernel32.dll", EntryPoint:="CreateFileA", CharSet:=CharSet.Ansi)>
        Private Function CreateFileA(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr
        End Function

        <DllImport("kernel32.dll", EntryPoint:="WriteFile", CharSet:=CharSet.Ansi)>
        Private Function WriteFile(ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
        End Function

        <DllImport("kernel32.dll", EntryPoint:="ReadFile", CharSet:=CharSet.Ansi)>
        Private Function ReadFile(ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
        End Function

        ''' <summary>
        ''' Opens the dongle at the device path for reading and writing (GENERIC_READ and
        ''' GENERIC_WRITE, shared, OPEN_EXISTING). Returns 0 when it is open, -1 when not.
        ''' </summary>
        Private Function DSXvk7RNBb(ByRef handle As Integer, ByVal device As Object) As Integer
            ' CreateFileA returns INVALID_HANDLE_VALUE, which is -1, when the path cannot be
            ' opened.
            handle = CInt(CreateFileA(CStr(device), &HC0000000, 3, 0, 3, 0, 0))
            If handle = -1 Then
                Return -1
            End If
            Return 0
        End Function

        Private Function LWkvXdhDUK(ByVal handle As Integer, ByVal buffer As Byte(), ByVal length As Integer) As Boolean
            Dim written As Integer
            ' Success needs a nonzero return and every requested byte written, so a short write
            ' counts as a failure.
            Return WriteFile(New IntPtr(handle), buffer, length, written, 0) <> 0 And written = length
        End Function

        Private Function PvMvouoTpv(ByVal handle As Integer, ByVal buffer As Byte(), ByVal length As Integer) As Boolean
            Dim read As Integer
            ' As with writing, a short read counts as a failure even when ReadFile itself
            ' succeeds.
            Return ReadFile(New IntPtr(handle), buffer, length, read, 0) <> 0 And read = length
        End Function

        ''' <summary>
        ''' The 8-byte key from the two password halves, each a hex text of 4 bytes: the first
        ''' half gives bytes 0 to 3, the second bytes 4 to 7.
        ''' </summary>
        Private Sub lOAv1ltFiV(ByVal first As Object, ByVal second As Object, ByVal key As Byte())
            Dim half As Byte() = Nothing
            DtPv4I8ZSa(first, half)
            ' Only the first 4 parsed bytes of each half are kept, so digits past the eighth are
            ' ignored: "0102030405" gives 01 02 03 04.
            Array.Copy(half, 0, key, 0, 4)
            DtPv4I8ZSa(second, half)
            Array.Copy(half, 0, key, 4, 4)
        End Sub

        ''' <summary>
        ''' A hex key text into its bytes, two digits a byte, in a 16-byte header: the two 8-byte
        ''' halves that ReadHeaderValue sends. Bytes the text does not reach stay 0.
        ''' </summary>
        Private Sub DtPv4I8ZSa(ByVal keyData As Object, ByRef header As Byte())
            Dim text As String = CStr(keyData)
            Dim index As Integer
            header = New Byte(15) {}
            ' Stops at the smaller of the text's digit pairs and 16. "0A1B2" has 5 characters and
            ' 5 \ 2 = 2, giving &H0A and &H1B while dropping the odd last digit. A non-hex pair
            ' makes Convert.ToByte throw.
            For index = 0 To Math.Min(text.Length \ 2, 16) - 1
                header(index) = Convert.ToByte(text.Substring(2 * index, 2), 16)
            Next
        End Sub

        Public Function ReadStringChunks(ByRef value As String, ByVal address As Short, ByVal length As Integer, ByVal key1 As Object, ByVal key2 As Object, ByVal handle As Object) As Short
            Dim result As Short
            Dim status As Integer
            Dim keyBuffer As Byte()
            Dim semaphore As Integer
            Dim chunkIndex As Short
            Dim endAddress As Short
            Dim data As Byte()
            Dim chunkSize As Integer
            Dim builder As StringBuilder
            keyBuffer = New Byte(8) {}
            data = New Byte(length) {}
            ' The key is parsed before the address check, so malformed hex throws even when the
            ' address is negative.
            lOAv1ltFiV(key1, key2, keyBuffer)
            ' A negative address is rejected with -81 before the device is contacted.
            If address < 0 Then
                result = -81
                Return result
            End If
            status = WPKbQkWuWO(handle, chunkSize)
            ' chunkSize is adjusted before the status is checked: anything under 100 becomes 16,
            ' and 100 or more is used as is.
            If chunkSize < 100 Then
                chunkSize = 16
            End If
            If status <> 0 Then
                result = CShort(status)
                Return result
            End If
            ' Reads must end at or below 495. Address 480 with length 20 gives 500 and returns
            ' -47. CShort throws OverflowException when the sum leaves the Short range.
            endAddress = CShort(address + length)
            If endAddress > 495 Then
                result = -47
                Return result
            End If
            ' The semaphore is taken only after the checks above, so their early returns have
            ' nothing to release.
            semaphore = CInt(CreateSemaphoreA(0, 1, 1, CStr(Global.Resources.IntBoxer.GetValue(16778))))
            WaitForSingleObject(CType(semaphore, IntPtr), -1)
            ' With chunkSize 16 and length 40 the loop runs chunkIndex 0 and 1, reading device
            ' addresses address and address+16 into data offsets 0 and 16. The loop variable ends
            ' one past the last value, so chunkIndex is 2 afterwards. When length is below
            ' chunkSize the range is 0 To -1, nothing runs and chunkIndex stays 0.
            For chunkIndex = 0 To CShort(length \ chunkSize - 1)
                status = Tmvv6p6c25(data, CShort(address + chunkIndex * chunkSize), CShort(chunkSize), keyBuffer, handle, CShort(chunkIndex * chunkSize))
                ' The semaphore is released before the fallback because the fallback waits on it
                ' again, and with a maximum count of 1 it would block forever. The fallback
                ' rereads the whole range, and its code becomes the result.
                If status <> 0 Then
                    ReleaseSemaphore(CType(semaphore, IntPtr), 1, 0)
                    CloseHandle(CType(semaphore, IntPtr))
                    result = OkpbSaxFlF(value, address, length, key1, key2, handle)
                    Return result
                End If
            Next
            ' Reads the remainder after the whole chunks. For length 40 it is 40 - 32 = 8 bytes at
            ' address+32 into data offset 32. For length 32 it is 0, and nothing more is read.
            If length - chunkSize * chunkIndex > 0 Then
                status = Tmvv6p6c25(data, CShort(address + chunkIndex * chunkSize), CShort(length - chunkSize * chunkIndex), keyBuffer, handle, CShort(chunkSize * chunkIndex))
                If status <> 0 Then
                    ReleaseSemaphore(CType(semaphore, IntPtr), 1, 0)
                    CloseHandle(CType(semaphore, IntPtr))
                    result = OkpbSaxFlF(value, address, length, key1, key2, handle)
                    Return result
                End If
            End If
            ReleaseSemaphore(CType(semaphore, IntPtr), 1, 0)
            CloseHandle(CType(semaphore, IntPtr))
            builder = New StringBuilder("", length)
            ' Fills the builder with length Chr(0) characters before the native copy writes the
            ' read bytes over them.
            For chunkIndex = 1 To CShort(length)
                Y0CpQgIxgVvOY5RsF2b(builder, 0)
            Next
            RtlMoveMemory(builder, data, length)
            value = builder.ToString()
            ' status is 0 here because every read succeeded or the method already returned. For
            ' length 0 no read runs, value is empty and the result comes from the earlier status
            ' check.
            result = CShort(status)
            Return result
        End Function

        Public Function ReadHeaderValue(ByVal keyData As Object, ByVal handle As Object) As Integer
            Dim result As Integer
            Dim status As Integer
            Dim semaphore As Integer
            Dim header As Byte()
            Dim buffer As Byte()
            buffer = New Byte(8) {}
            DtPv4I8ZSa(keyData, header)
            semaphore = CInt(CreateSemaphoreA(0, 1, 1, CStr(Global.Resources.IntBoxer.GetValue(16778))))
            WaitForSingleObject(CType(semaphore, IntPtr), -1)
            ' Sends header bytes 8 to 15 as half 0, then bytes 0 to 7 as half 1, the second only
            ' if the first returned 0. The result is the first nonzero code, or 0.
            status = iXJv3rr6wy(header, 0, handle, 8)
            If status = 0 Then
                status = iXJv3rr6wy(header, 1, handle, 0)
            End If
            ReleaseSemaphore(CType(semaphore, IntPtr), 1, 0)
            CloseHandle(CType(semaphore, IntPtr))
            result = status
            Return result
        End Function

        Public Function CombineBuffers(ByRef first As Byte(), ByRef second As Byte(), ByVal handle As Object) As Integer
            Dim result As Integer
            Dim status As Integer
            Dim semaphore As Integer
            semaphore = CInt(CreateSemaphoreA(0, 1, 1, CStr(Global.Resources.IntBoxer.GetValue(16778))))
            WaitForSingleObject(CType(semaphore, IntPtr), -1)
            ' One block exchange at offset 0: first's bytes 0 to 7 go to the dongle and the reply
            ' lands in second's bytes 0 to 7, so both need at least 8 bytes.
            status = OPZvfC1WBM(first, second, handle, 0)
            ReleaseSemaphore(CType(semaphore, IntPtr), 1, 0)
            CloseHandle(CType(semaphore, IntPtr))
            result = status
            Return result
        End Function

        Public Function ToHexString(ByVal text As Object, ByRef hex As String, ByVal handle As Object) As Integer
            Dim result As Integer
            Dim semaphore As Integer
            Dim source As Byte()
            Dim target As Byte()
            Dim index As Integer
            Dim length As Integer
            Dim copyLength As Integer
            Dim status As Integer
            ' The length includes the terminating zero and is raised to at least 8 so one whole
            ' block exists. "abc" gives 3 + 1 = 4, raised to 8, while copyLength stays 4.
            length = lstrlenA(CStr(text)) + 1
            copyLength = length
            If length < 8 Then
                length = 8
            End If
            ' New Byte(length) holds length + 1 bytes, so every offset the loops use is in range,
            ' and bytes past copyLength stay zero.
            source = New Byte(length) {}
            target = New Byte(length) {}
            RtlMoveMemory(source, CStr(text), copyLength)
            ' target starts as a full copy of source, so any byte the dongle does not replace
            ' keeps its plain value.
            nn0QReIK8s29c7BpttB(source, target, 0)
            semaphore = CInt(CreateSemaphoreA(0, 1, 1, CStr(Global.Resources.IntBoxer.GetValue(16778))))
            WaitForSingleObject(CType(semaphore, IntPtr), -1)
            ' Only whole 8-byte blocks are sent. For "abcdefghij" the length is 11, the loop runs
            ' index 0 alone, and bytes 8 to 10 stay as copied. A failing block stops the loop,
            ' leaves later blocks as copied, and its code is returned.
            For index = 0 To length - 8 Step 8
                status = OPZvfC1WBM(source, target, handle, CShort(index))
                If status <> 0 Then
                    Exit For
                End If
            Next
            ReleaseSemaphore(CType(semaphore, IntPtr), 1, 0)
            CloseHandle(CType(semaphore, IntPtr))
            hex = ""
            ' Formats length bytes, leaving out each array's extra last byte. The hex text is
            ' built even when a block failed.
            For index = 0 To length - 1
                hex = hex & target(index).ToString(CStr(Global.Resources.IntBoxer.GetValue(16770)))
            Next
            result = status
            Return result
        End Function

        Public Function GetStatusCode(ByVal handle As Object) As Integer
            Dim result As Integer
            Dim status As Integer
            Dim semaphore As Integer
            semaphore = CInt(CreateSemaphoreA(0, 1, 1, CStr(Global.Resources.IntBoxer.GetValue(16778))))
            WaitForSingleObject(CType(semaphore, IntPtr), -1)
            status = CheckBlockChecksum(handle)
            ReleaseSemaphore(CType(semaphore, IntPtr), 1, 0)
            CloseHandle(CType(semaphore, IntPtr))
            result = status
            Return result
        End Function

        Private Function CheckBlockChecksum(ByVal device As Object) As Integer
            Dim result As Integer
            Dim request() As Byte
            Dim response() As Byte
            Dim handle As Integer
            request = New Byte(25) {}
            response = New Byte(25) {}
            If DSXvk7RNBb(handle, device) <> 0 Then
                result = -92
                Return result
            End If
            ' The request is 2 bytes, a 0 and command &H20. The first reply byte decides the
            ' result: 0 gives 0 and anything else gives -82.
            request(1) = &H20
            If Not LWkvXdhDUK(handle, request, 2) Then
                CloseHandle(CType(handle, IntPtr))
                result = -93
                Return result
            End If
            ' A failed read gives -93 here, the same code as a failed write.
            If Not PvMvouoTpv(handle, response, 2) Then
                CloseHandle(CType(handle, IntPtr))
                result = -93
                Return result
            End If
            ' The handle is closed on every path after a successful open, before the reply is
            ' examined.
            CloseHandle(CType(handle, IntPtr))
            If response(0) <> 0 Then
                result = -82
            Else
                result = 0
            End If
            Return result
        End Function

        Public Function ReadShortValue(ByRef value As Short, ByVal handle As Object) As Integer
            Dim result As Integer
            Dim status As Integer
            Dim semaphore As Integer
            semaphore = CInt(CreateSemaphoreA(0, 1, 1, CStr(Global.Resources.IntBoxer.GetValue(16778))))
            WaitForSingleObject(CType(semaphore, IntPtr), -1)
            status = ReadPayloadCode(value, handle)
            ReleaseSemaphore(CType(semaphore, IntPtr), 1, 0)
            CloseHandle(CType(semaphore, IntPtr))
            result = status
            Return result
        End Function

        Private Function ReadPayloadCode(ByRef value As Short, ByVal device As Object) As Integer
            Dim result As Integer
            Dim request() As Byte
            Dim response() As Byte
            Dim handle As Integer
            request = New Byte(25) {}
            response = New Byte(25) {}
            If DSXvk7RNBb(handle, device) <> 0 Then
                result = -92
                Return result
            End If
            request(1) = &H5
            ' The write length is 1, so only request(0) is sent, and exactly one reply byte is
            ' read.
            If Not LWkvXdhDUK(handle, request, 1) Then
                CloseHandle(CType(handle, IntPtr))
                result = -93
                Return result
            End If
            If Not PvMvouoTpv(handle, response, 1) Then
                CloseHandle(CType(handle, IntPtr))
                result = -93
                Return result
            End If
            CloseHandle(CType(handle, IntPtr))
            ' The reply byte widens into value, so it lies in 0 to 255.
            value = response(0)
            result = 0
            Return result
        End Function

        ''' <summary>
        ''' The byte-at-a-time fallback of ReadStringChunks: reads length bytes from address on
        ''' through BuildHeaderRecord, under the same named semaphore. value is set only when every
        ''' byte was read; otherwise the first failure's code is returned.
        ''' </summary>
        Private Function OkpbSaxFlF(ByRef value As String, ByVal address As Short, ByVal length As Integer, ByVal key1 As Object, ByVal key2 As Object, ByVal handle As Object) As Short
            Dim status As Integer
            Dim keyBuffer As Byte() = New Byte(8) {}
            Dim data As Byte() = New Byte(length) {}
            Dim semaphore As Integer
            Dim index As Integer
            Dim builder As StringBuilder
            lOAv1ltFiV(key1, key2, keyBuffer)
            ' Takes the semaphore itself; ReadStringChunks releases its hold before calling here.
            semaphore = CInt(CreateSemaphoreA(0, 1, 1, CStr(Global.Resources.IntBoxer.GetValue(16778))))
            WaitForSingleObject(CType(semaphore, IntPtr), -1)
            ' Byte index comes from device address address + index and lands in data(index). The
            ' first nonzero status stops the loop. With length 0 the loop does not run, status
            ' keeps its default 0 and value becomes empty.
            For index = 0 To length - 1
                status = BuildHeaderRecord(data(index), CShort(address + index), keyBuffer, handle)
                If status <> 0 Then
                    Exit For
                End If
            Next
            ReleaseSemaphore(CType(semaphore, IntPtr), 1, 0)
            CloseHandle(CType(semaphore, IntPtr))
            If status = 0 Then
                builder = New StringBuilder("", length)
                RtlMoveMemory(builder, data, length)
                value = builder.ToString()
            End If
            Return CShort(status)
        End Function

        Private Sub Y0CpQgIxgVvOY5RsF2b(ByVal builder As StringBuilder, ByVal value As Integer)
            ' With value 0 this appends a NUL character, which is what ReadStringChunks pads with.
            builder.Append(Chr(value))
        End Sub

        ''' <summary>
        ''' Copies source into target from start on, so that bytes no block call reaches are
        ''' formatted as they are.
        ''' </summary>
        Private Sub nn0QReIK8s29c7BpttB(ByVal source As Byte(), ByVal target As Byte(), ByVal start As Integer)
            ' Copies everything from start to the end of source, so target must be at least as
            ' long as source.
            Array.Copy(source, start, target, start, source.Length - start)
        End Sub

        ''' <summary>
        ''' Sends one 8-byte half of the key with command byte &amp;H22: the half's index, then the
        ''' 8 bytes of header from offset on. A nonzero reply byte gives -82. A failed open gives
        ''' -92, a failed write -93 and a failed read -94.
        ''' </summary>
        Private Function iXJv3rr6wy(ByVal header As Byte(), ByVal index As Integer, ByVal device As Object, ByVal offset As Integer) As Integer
            Dim request() As Byte = New Byte(25) {}
            Dim response() As Byte = New Byte(25) {}
            Dim handle As Integer
            Dim position As Integer
            If DSXvk7RNBb(handle, device) <> 0 Then
                Return -92
            End If
            request(1) = &H22
            ' The half's index, 0 or 1 from ReadHeaderValue, tells the dongle which 8-byte half
            ' follows.
            request(2) = CByte(index)
            For position = 0 To 7
                ' offset + 7 must lie within header. ReadHeaderValue passes offsets 8 and 0 into a
                ' 16-byte header.
                request(3 + position) = header(offset + position)
            Next
            ' 11 bytes go out: a 0, &H22, the index and the 8 key bytes. Only the single status
            ' byte is read back.
            If Not LWkvXdhDUK(handle, request, 11) Then
                CloseHandle(CType(handle, IntPtr))
                Return -93
            End If
            If Not PvMvouoTpv(handle, response, 1) Then
                CloseHandle(CType(handle, IntPtr))
                Return -94
            End If
            CloseHandle(CType(handle, IntPtr))
            If response(0) <> 0 Then
                Return -82
            End If
            Return 0
        End Function

        ''' <summary>
        ''' The dongle encrypts the 8 bytes of source at offset into target at the same offset,
        ''' with command byte &amp;H23. The reply is a status byte, 0 when done and otherwise -82,
        ''' then the 8 encrypted bytes. A failed open gives -92, a failed write -93 and a failed
        ''' read -94.
        ''' </summary>
        Private Function OPZvfC1WBM(ByVal source As Byte(), ByVal target As Byte(), ByVal device As Object, ByVal offset As Integer) As Integer
            Dim request() As Byte = New Byte(25) {}
            Dim response() As Byte = New Byte(25) {}
            Dim handle As Integer
            Dim position As Integer
            If DSXvk7RNBb(handle, device) <> 0 Then
                Return -92
            End If
            request(1) = &H23
            For position = 0 To 7
                request(2 + position) = source(offset + position)
            Next
            ' 10 bytes go out: a 0, &H23 and the 8 source bytes. The reply read is 9 bytes long.
            If Not LWkvXdhDUK(handle, request, 10) Then
                CloseHandle(CType(handle, IntPtr))
                Return -93
            End If
            If Not PvMvouoTpv(handle, response, 9) Then
                CloseHandle(CType(handle, IntPtr))
                Return -94
            End If
            CloseHandle(CType(handle, IntPtr))
            If response(0) <> 0 Then
                Return -82
            End If
            ' target changes only after a zero status byte, so on any failure it keeps what it
            ' held. ToHexString relies on this for its copied bytes.
            For position = 0 To 7
                target(offset + position) = response(1 + position)
            Next
            Return 0
        End Function
    End Module
End Namespace
