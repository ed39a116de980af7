' Builds and parses the framed byte packets of a command protocol. Each ManCommand holds one
' command's fields and payload. PacketGet turns them into a frame through a table of builders
' indexed by packet type, and PacketSet fills them back in from a received frame whose first three
' bytes must be F1 and whose fourth names the type. Short layouts carry a one-byte length, large
' ones a four-byte length, and with ACUFrame set most layouts also pass through ACUPacket.
' PacketFindStart and the shared ReadFrame locate a frame in a receive buffer and size it before
' PacketSet decodes it.
Imports Velvero.DALRADEXTools
Imports Velvero.DALRADEXTools.GeneralConvert

Public Class ManCommand

#Region "Properties"

	'####################################################################
	' Used as CommandNumber for tunnel packets
	' It doesn't ensure that the CommandNumber is unique (at a time).
	' When it overflows CommandNumber will be negative
	'####################################################################
	Private Shared iGlobalCommandCount As Integer

    ''' <summary>
    ''' Type codes, written as the frame's type byte and used as indexes into the builder table.
    ''' Several names share a value (BigLinkControl and ClientLink are both &amp;HA, and the
    ''' mobile-terminal names reuse &amp;HA to &amp;HD), so a Select Case on a value matches every
    ''' alias. MAXPACKET equals Reset and fixes the table size at 0 to 19. Values above it, such as
    ''' UnknownCommand at 161, are only parsed, never built.
    ''' </summary>
    Public Enum ePacketType
        Invalid = -1            ' Consider corrupted frame
        NormalReplyOld = &HFF           ' SHOULD NOT BE USED (form of bad packet) !!!!
        Normal = &H0                    ' 241.241.241.<1|2|4|?>
        NormalReply = &H1
        NormalNew = &H2
        NormalNewReply = &H3
        LinkControl = &H4
        NormalNewBig = &H6
        NormalReplyBig = &H7
        Big = &H8
        BigReply = &H9
        BigLinkControl = &HA
        ClientLink = &HA                ' the host's link control to a tunnel client
        Tunnel = &HB
        TunnelReply = &HC
        TunnelNoReply = &HD
        EncBig = &HE
        EncBigReply = &HF
        EncBig2 = &H10
        EncBig2Reply = &H11
        NoReply = &H12
        Reset = &H13
        MAXPACKET = &H13
        ' Any thing accepted to &H0A1 (161) must be updated below (ReadFrame method)
        UnknownCommand = &HA1
        ' The reply that a terminal application gives ECRInterface, which takes Normal replies
        DALRADEX_MAN_OK = &H0
        ' Command numbers: 10 carries a ManCommand packet, 222 a payment, 251 opens and 15 readies
        DALRADEX_MAN_C = 10
        AdminReady = 15
        DALRADEX_MAN_Cprotected = 222
        Wait_OK_Response = 251
        ' The Tunnel application's packets with its tunnel server and its terminals: a command
        ' (Tunnel) and its reply (TunnelReply) each way, what it passes over (TunnelNoReply and the
        ' link control), and the Normal packet it hands back to the cash register
        CommandFromMobileTerminal = &HB
        CommandToMobileTerminal = &HB
        CommandResponseFromServer = &HC
        CommandResponseFromTerminal = &HC
        CommandToTerminal = &HD
        CommandFromTerminal = &HA
        CommandResponseToTerminal = &H0
        ' The operator GUI's commands: input, select list, deny cancel and text
        DialogInput = 1001
        DialogSelectList = 1002
        DeandCancel = 1003
        DALRADEX_MAN_PROMPTSETDATA = 1004
    End Enum

    Public Enum eStatus
        _OK = 0
    End Enum

    ''' <summary>
    ''' Public fields that PacketSet fills and the PacketGet builders read. Each layout carries only
    ''' some of them: Status travels only in replies, Connection only in Big, BigLinkControl and the
    ''' Tunnel requests, and CommandNumber only in the Tunnel layouts.
    ''' </summary>
    Public CommandNumber As Integer
    Public PacketType As ManCommand.ePacketType
    Public ApplicationType As Integer
    Public TerminalID As Integer
    Public TargetTerminalID As Integer
    Private iLocalIP As Integer
    Public Connection As Integer
    Public Command As Integer
    Public Status As Integer
    ''' <summary>
    ''' When True, most builders pass the finished frame to ACUPacket, and PacketSet unwraps input
    ''' through it first. PacketFindStart also switches to scanning for a leading 2 byte.
    ''' </summary>
    Public ACUFrame As Boolean
    Public Data() As Byte

    Private sEncryptionKey() As Byte
    Private iEncryptionKeyID As Integer

    ''' <summary>
    ''' The address is held as an Integer and converted through GeneralConvert each time it is read
    ''' or written, so the getter does not return the exact string that was set.
    ''' </summary>
    Public Property LocalIP() As String
        Get
            Return GeneralConvert.Int2IP(Me.iLocalIP)
        End Get
        Set(ByVal Value As String)
            Me.iLocalIP = GeneralConvert.IP2Int(Value)
        End Set
    End Property

    ''' <summary>
    ''' Stores the caller's array reference rather than a copy, so later changes to that array are
    ''' seen here. It returns True in every case.
    ''' </summary>
    Public Function SetEncryptionKey(ByVal iKeyID As Integer, ByVal sKey() As Byte) As Boolean
        Me.sEncryptionKey = sKey
        Me.iEncryptionKeyID = iKeyID
        Return (True)
    End Function

    ''' <summary>
    ''' The getter wraps Data in a new ByteArray on each call and returns Nothing while Data is
    ''' Nothing. Setting Nothing clears Data.
    ''' </summary>
    Public Property DataArray() As ByteArray
        Get
            If Me.Data Is Nothing Then Return Nothing
            Return New ByteArray(Data)
        End Get
        Set(ByVal Value As ByteArray)
            If Value Is Nothing Then
                Data = Nothing
            Else
                Data = Value.Array
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builders use this for both the length fields and the buffer sizes, so a Nothing payload
    ''' counts as 0 bytes.
    ''' </summary>
    Public ReadOnly Property DataLen() As Integer
        Get
            If Not Me.Data Is Nothing Then
                Return Me.Data.Length
            Else
                Return 0
            End If
        End Get
    End Property

#End Region

#Region "Init/Deinit"

	''' <summary>
	''' Interlocked.Increment makes the counter bump atomic, so constructors running at the same
	''' time on different threads get different numbers until the counter wraps.
	''' </summary>
	Public Sub New()
		Me.CommandNumber = Threading.Interlocked.Increment(iGlobalCommandCount)
		PacketType = ePacketType.Normal
		ACUFrame = False
	End Sub

	''' <summary>
	''' PacketSet runs here with ACUFrame still False, so sPacket is parsed as an unwrapped frame.
	''' Its return value is dropped, so on a bad frame the fields keep their defaults and the new
	''' CommandNumber.
	''' </summary>
	Public Sub New(ByVal sPacket() As Byte)
		Me.CommandNumber = Threading.Interlocked.Increment(iGlobalCommandCount)
		PacketType = ePacketType.Normal
		ACUFrame = False
		PacketSet(sPacket)
	End Sub

	''' <summary>
	''' Signature shared by every builder: it takes the command and returns its frame, or Nothing
	''' when the payload is too long for the layout.
	''' </summary>
	Public Delegate Function PacketGetDelegate(ByVal oCMD As ManCommand) As Byte()

	''' <summary>
	''' Filled once, when the class is first used, and shared by all instances.
	''' </summary>
	Private Shared arrPacketGetDelegates() As PacketGetDelegate = InitPacketGetDelegates()

#End Region

    ''' <summary>
    ''' Looks up the builder by the numeric value of PacketType. Types with no builder, such as 5,
    ''' 14 to 17 and NormalReplyOld, yield Nothing.
    ''' </summary>
    Public Function PacketGet() As Byte()
		Dim oDelegate As PacketGetDelegate = arrPacketGetDelegates(CInt(Me.PacketType))
		If oDelegate Is Nothing Then Return Nothing
		Return oDelegate(Me)
    End Function

    ''' <summary>
    ''' Sized to MAXPACKET, so the array holds indexes 0 to 19. Slots that are not assigned stay
    ''' Nothing, which PacketGet treats as "no frame".
    ''' </summary>
    Private Shared Function InitPacketGetDelegates() As PacketGetDelegate()
		Dim arrDelegates(ePacketType.MAXPACKET) As PacketGetDelegate

		arrDelegates(ePacketType.Normal) = AddressOf PacketGet_0
		arrDelegates(ePacketType.NormalReply) = AddressOf PacketGet_1
		arrDelegates(ePacketType.NormalNew) = AddressOf PacketGet_2
		arrDelegates(ePacketType.NormalNewReply) = AddressOf PacketGet_3
		arrDelegates(ePacketType.LinkControl) = AddressOf PacketGet_4
		arrDelegates(ePacketType.NormalNewBig) = AddressOf PacketGet_6
		arrDelegates(ePacketType.NormalReplyBig) = AddressOf PacketGet_7
		arrDelegates(ePacketType.Big) = AddressOf PacketGet_Big_8
		arrDelegates(ePacketType.BigReply) = AddressOf PacketGet_BigReply_9
		arrDelegates(ePacketType.BigLinkControl) = AddressOf PacketGet_BigLinkControl_10
		arrDelegates(ePacketType.Tunnel) = AddressOf PacketGet_11
		arrDelegates(ePacketType.TunnelReply) = AddressOf PacketGet_12
		arrDelegates(ePacketType.TunnelNoReply) = AddressOf PacketGet_13
		arrDelegates(ePacketType.NoReply) = AddressOf PacketGet_18
		arrDelegates(ePacketType.Reset) = AddressOf PacketGet_19

		Return arrDelegates
	End Function

	Private Shared Function PacketGet_0(ByVal oCMD As ManCommand) As Byte()
		' The 5-byte header plus four 4-byte ints gives 21. The length byte counts the 16 int
		' bytes plus the data, so it holds at most 239 data bytes. Example: 10 data bytes give 26
		' in the length byte and a 31-byte frame.
		If oCMD.DataLen > 239 Then Return Nothing
		Dim buf As BufferAllocated = New BufferAllocated(21 + oCMD.DataLen)
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(ePacketType.Normal, Byte))
		buf.Write(CType(16 + oCMD.DataLen, Byte))
		buf.Write(Int2Bytes(oCMD.ApplicationType))
		buf.Write(Int2Bytes(0))
		buf.Write(Int2Bytes(oCMD.Command))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
		' With ACUFrame set, the result is ACUPacket's wrapping of this frame rather than the raw
		' bytes, and its length may differ from the buffer's.
		If oCMD.ACUFrame Then Return ACUPacket.Write(buf.Read)
		Return buf.Read
	End Function

	Private Shared Function PacketGet_1(ByVal oCMD As ManCommand) As Byte()
		If oCMD.DataLen > 247 Then Return Nothing
		Dim buf As BufferAllocated = New BufferAllocated(13 + oCMD.DataLen)
		' Reply layout: a 5-byte header, Status at 5, data length at 9 and data from 13. The
		' length byte counts 8 plus the data (at most 247 bytes), so the frame is 13 + DataLen bytes.
		buf.Write(Int2Bytes(&HF1F1F100))
		buf.Write(CType(8 + oCMD.DataLen, Byte))
		buf.Write(Int2Bytes(oCMD.Status))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
		If oCMD.ACUFrame Then Return ACUPacket.Write(buf.Read)
		Return buf.Read
	End Function

	''' <summary>
	''' Same layout and 239-byte limit as PacketGet_0, differing only in the type byte.
	''' </summary>
	Private Shared Function PacketGet_2(ByVal oCMD As ManCommand) As Byte()
		If oCMD.DataLen > 239 Then Return Nothing
		Dim buf As BufferAllocated = New BufferAllocated(21 + oCMD.DataLen)
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(ePacketType.NormalNew, Byte))
		buf.Write(CType(16 + oCMD.DataLen, Byte))
		buf.Write(Int2Bytes(oCMD.ApplicationType))
		buf.Write(Int2Bytes(0))
		buf.Write(Int2Bytes(oCMD.Command))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
		If oCMD.ACUFrame Then Return ACUPacket.Write(buf.Read)
		Return buf.Read
	End Function

	''' <summary>
	''' Same reply layout as PacketGet_1, with a different header constant.
	''' </summary>
	Private Shared Function PacketGet_3(ByVal oCMD As ManCommand) As Byte()
		If oCMD.DataLen > 247 Then Return Nothing
		Dim buf As BufferAllocated = New BufferAllocated(13 + oCMD.DataLen)
		buf.Write(Int2Bytes(&HF1F1F101))
		buf.Write(CType(8 + oCMD.DataLen, Byte))
		buf.Write(Int2Bytes(oCMD.Status))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
		If oCMD.ACUFrame Then Return ACUPacket.Write(buf.Read)
		Return buf.Read
	End Function

	''' <summary>
	''' Same layout and 239-byte limit as PacketGet_0, differing only in the type byte.
	''' </summary>
	Private Shared Function PacketGet_4(ByVal oCMD As ManCommand) As Byte()
		If oCMD.DataLen > 239 Then Return Nothing
		Dim buf As BufferAllocated = New BufferAllocated(21 + oCMD.DataLen)
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(ePacketType.LinkControl, Byte))
		buf.Write(CType(16 + oCMD.DataLen, Byte))
		buf.Write(Int2Bytes(oCMD.ApplicationType))
		buf.Write(Int2Bytes(0))
		buf.Write(Int2Bytes(oCMD.Command))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
		If oCMD.ACUFrame Then Return ACUPacket.Write(buf.Read)
		Return buf.Read
	End Function

	''' <summary>
	''' Large layout: a header int, a four-byte length that counts 16 plus the data, then
	''' ApplicationType, a zero, Command and DataLen. There is no size check. Example: 100 data
	''' bytes give a length of 116 and a 124-byte frame, matching PacketSet's length + 8 for
	''' NormalNewBig.
	''' </summary>
	Private Shared Function PacketGet_6(ByVal oCMD As ManCommand) As Byte()
		Dim buf As BufferAllocated = New BufferAllocated(24 + oCMD.DataLen)
		buf.Write(Int2Bytes(&HF1F1F106))
		buf.Write(Int2Bytes(16 + oCMD.DataLen))
		buf.Write(Int2Bytes(oCMD.ApplicationType))
		buf.Write(Int2Bytes(0))
		buf.Write(Int2Bytes(oCMD.Command))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
		If oCMD.ACUFrame Then Return ACUPacket.Write(buf.Read)
		Return buf.Read
	End Function

	''' <summary>
	''' Large reply: a header int, a length of 8 plus the data, Status and DataLen, then data from
	''' offset 16. Example: 4 data bytes give a length of 12 and a 20-byte frame.
	''' </summary>
	Private Shared Function PacketGet_7(ByVal oCMD As ManCommand) As Byte()
		Dim buf As BufferAllocated = New BufferAllocated(16 + oCMD.DataLen)
		buf.Write(Int2Bytes(&HF1F1F107))
		buf.Write(Int2Bytes(8 + oCMD.DataLen))
		buf.Write(Int2Bytes(oCMD.Status))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
		If oCMD.ACUFrame Then Return ACUPacket.Write(buf.Read)
		Return buf.Read
	End Function

	''' <summary>
	''' Writes straight into an array instead of using BufferAllocated. This builder never applies
	''' ACU wrapping, even when ACUFrame is set.
	''' </summary>
	Private Shared Function PacketGet_Big_8(ByVal oCMD As ManCommand) As Byte()
		Dim iDataLen As Integer = oCMD.DataLen
		' In VB the bound is the last index, so this allocates 24 + iDataLen bytes: six 4-byte
		' fields, then the payload at offset 24.
		Dim buf() As Byte = New Byte(23 + iDataLen) {}
		Int2Bytes(buf, 0, &HF1F1F108)
		Int2Bytes(buf, 4, 16 + iDataLen)
		Int2Bytes(buf, 8, oCMD.ApplicationType)
		Int2Bytes(buf, 12, oCMD.Connection)
		Int2Bytes(buf, 16, oCMD.Command)
		' The copy is skipped for an empty payload, so a Nothing Data is never passed to
		' BlockCopy.
		If iDataLen = 0 Then
			Int2Bytes(buf, 20, 0)
		Else
			Int2Bytes(buf, 20, iDataLen)
			Buffer.BlockCopy(oCMD.Data, 0, buf, 24, iDataLen)
		End If
		Return buf
	End Function

	''' <summary>
	''' Same 24-byte header as PacketGet_Big_8, but offset 12 carries Status instead of Connection,
	''' which is where PacketSet's BigReply case reads it.
	''' </summary>
	Private Shared Function PacketGet_BigReply_9(ByVal oCMD As ManCommand) As Byte()
		Dim iDataLen As Integer = oCMD.DataLen
		Dim buf() As Byte = New Byte(23 + iDataLen) {}
		Int2Bytes(buf, 0, &HF1F1F109)
		Int2Bytes(buf, 4, 16 + iDataLen)
		Int2Bytes(buf, 8, oCMD.ApplicationType)
		Int2Bytes(buf, 12, oCMD.Status)
		Int2Bytes(buf, 16, oCMD.Command)
		If iDataLen = 0 Then
			Int2Bytes(buf, 20, 0)
		Else
			Int2Bytes(buf, 20, iDataLen)
			Buffer.BlockCopy(oCMD.Data, 0, buf, 24, iDataLen)
		End If
		Return buf
	End Function

	''' <summary>
	''' Identical to PacketGet_Big_8 except for the header constant. Array.Copy and Buffer.BlockCopy
	''' give the same bytes for a Byte array.
	''' </summary>
	Private Shared Function PacketGet_BigLinkControl_10(ByVal oCMD As ManCommand) As Byte()
		Dim iDataLen As Integer = oCMD.DataLen
		Dim buf() As Byte = New Byte(23 + iDataLen) {}
		Int2Bytes(buf, 0, &HF1F1F10A)
		Int2Bytes(buf, 4, 16 + iDataLen)
		Int2Bytes(buf, 8, oCMD.ApplicationType)
		Int2Bytes(buf, 12, oCMD.Connection)
		Int2Bytes(buf, 16, oCMD.Command)
		If iDataLen = 0 Then
			Int2Bytes(buf, 20, 0)
		Else
			Int2Bytes(buf, 20, iDataLen)
			Array.Copy(oCMD.Data, 0, buf, 24, iDataLen)
		End If
		Return buf
	End Function

	''' <summary>
	''' Tunnel layout: three F1 bytes, the type byte, a four-byte length that counts 20 plus the
	''' data, then CommandNumber, ApplicationType, Connection, Command and DataLen, with data from
	''' offset 28. Example: 12 data bytes give a length of 32 and a 40-byte frame.
	''' </summary>
	Private Shared Function PacketGet_11(ByVal oCMD As ManCommand) As Byte()
		Dim buf As BufferAllocated = New BufferAllocated(28 + oCMD.DataLen)
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(&HF1, Byte))
		buf.Write(CType(ePacketType.Tunnel, Byte))
		buf.Write(Int2Bytes(20 + oCMD.DataLen))
		' CommandNumber goes out at offset 8, and PacketSet's Tunnel cases read it back into the
		' receiving object, so a reply can carry the request's number.
		buf.Write(Int2Bytes(oCMD.CommandNumber))
		buf.Write(Int2Bytes(oCMD.ApplicationType))
		buf.Write(Int2Bytes(oCMD.Connection))
		buf.Write(Int2Bytes(oCMD.Command))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
        ' Tunnel frames use ACUPacket.WriteSerial, whereas the Normal layouts use ACUPacket.Write.
        If oCMD.ACUFrame Then Return (ACUPacket.WriteSerial(buf.Read))
		Return buf.Read
	End Function

	''' <summary>
	''' Same size as the Tunnel request, but offset 16 holds Status rather than Connection, matching
	''' PacketSet's TunnelReply case.
	''' </summary>
	Private Shared Function PacketGet_12(ByVal oCMD As ManCommand) As Byte()
		Dim buf As BufferAllocated = New BufferAllocated(28 + oCMD.DataLen)
		buf.Write(Int2Bytes(&HF1F1F10C))
		buf.Write(Int2Bytes(20 + oCMD.DataLen))
		buf.Write(Int2Bytes(oCMD.CommandNumber))
		buf.Write(Int2Bytes(oCMD.ApplicationType))
        buf.Write(Int2Bytes(oCMD.Status))
		buf.Write(Int2Bytes(oCMD.Command))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
        If oCMD.ACUFrame Then Return (ACUPacket.WriteSerial(buf.Read))
		Return buf.Read
	End Function

    ''' <summary>
    ''' Same layout as PacketGet_11 with the TunnelNoReply type byte. It returns the raw frame even
    ''' when ACUFrame is set.
    ''' </summary>
    Private Shared Function PacketGet_13(ByVal oCMD As ManCommand) As Byte()
        Dim buf As BufferAllocated = New BufferAllocated(28 + oCMD.DataLen)
        buf.Write(CType(&HF1, Byte))
        buf.Write(CType(&HF1, Byte))
        buf.Write(CType(&HF1, Byte))
        buf.Write(CType(ePacketType.TunnelNoReply, Byte))
        buf.Write(Int2Bytes(20 + oCMD.DataLen))
        buf.Write(Int2Bytes(oCMD.CommandNumber))
        buf.Write(Int2Bytes(oCMD.ApplicationType))
        buf.Write(Int2Bytes(oCMD.Connection))
        buf.Write(Int2Bytes(oCMD.Command))
        buf.Write(Int2Bytes(oCMD.DataLen))
        buf.Write(oCMD.Data)
        Return buf.Read
    End Function

    ''' <summary>
    ''' Same 24 + DataLen layout as PacketGet_6, with a zero at offset 12 and no size limit.
    ''' </summary>
    Private Shared Function PacketGet_18(ByVal oCMD As ManCommand) As Byte()
		Dim buf As BufferAllocated = New BufferAllocated(24 + oCMD.DataLen)
		buf.Write(Int2Bytes(&HF1F1F112))
		buf.Write(Int2Bytes(16 + oCMD.DataLen))
		buf.Write(Int2Bytes(oCMD.ApplicationType))
		buf.Write(Int2Bytes(0))
        buf.Write(Int2Bytes(oCMD.Command))
		buf.Write(Int2Bytes(oCMD.DataLen))
		buf.Write(oCMD.Data)
        If oCMD.ACUFrame Then Return ACUPacket.Write(buf.Read)
		Return buf.Read
    End Function

    ''' <summary>
    ''' Same one-byte-length layout and 239-byte limit as PacketGet_0, with the Reset type byte.
    ''' </summary>
    Private Shared Function PacketGet_19(ByVal oCMD As ManCommand) As Byte()
        If oCMD.DataLen > 239 Then Return Nothing
        Dim buf As BufferAllocated = New BufferAllocated(21 + oCMD.DataLen)
        buf.Write(CType(&HF1, Byte))
        buf.Write(CType(&HF1, Byte))
        buf.Write(CType(&HF1, Byte))
        buf.Write(CType(ePacketType.Reset, Byte))
        buf.Write(CType(16 + oCMD.DataLen, Byte))
        buf.Write(Int2Bytes(oCMD.ApplicationType))
        buf.Write(Int2Bytes(0))
        buf.Write(Int2Bytes(oCMD.Command))
        buf.Write(Int2Bytes(oCMD.DataLen))
        buf.Write(oCMD.Data)
        If oCMD.ACUFrame Then Return ACUPacket.Write(buf.Read)
        Return buf.Read
    End Function

#Region "Packet Set"

    ' JUST CHECKING BEGINING OF FRAME!!! NOT END OF FRAME (correct if some buffer), NOT CORRECTNESS OF FRAME (CRC), JUST CHECKING first bytes
    Public Function PacketFindStart(ByVal sPacket() As Byte) As Integer
        ' >0 if frame possible at this pos
        Try
            ' A Nothing buffer leaves the Try and falls through to return 0.
            If sPacket Is Nothing Then Exit Try
            If Me.ACUFrame Then
                ' ACU FRAME
                Dim I As Integer
                ' Looks for a 2 byte followed by three F1 bytes and a type byte below 5 or equal
                ' to 161. The bound keeps I + 4 inside the array.
                For I = 0 To sPacket.Length - 5
                    If sPacket(I) = 2 Then
                        If sPacket(I + 1) = &HF1 AndAlso sPacket(I + 2) = &HF1 AndAlso sPacket(I + 3) = &HF1 Then
                            If sPacket(I + 4) < 5 _
                            OrElse sPacket(I + 4) = 161 Then
                                ' Ok
                                Return I
                            End If
                        End If
                    End If
                Next
                Return I
            Else
                ' NO ACU FRAME
                Dim I As Integer = 0
                ' Looks for three F1 bytes followed by a type byte from 8 to 17. The loop
                ' condition keeps I + 3 inside the array.
                While sPacket.Length > 3 + I
                    If sPacket(I) = &HF1 AndAlso sPacket(I + 1) = &HF1 AndAlso sPacket(I + 2) = &HF1 AndAlso sPacket(I + 3) >= 8 AndAlso sPacket(I + 3) <= 17 Then
                        Return I
                    End If
                    I = I + 1
                End While
                ' When no match is found, the scan stops at Length - 3: for a 10-byte buffer the
                ' result is 7, so the last three bytes, which could still begin a marker, lie at
                ' or after the returned position.
                Return I
            End If
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Lets the type come from the frame's own type byte rather than being forced.
    ''' </summary>
    Public Function PacketSet(ByVal sPacket() As Byte, Optional ByVal bACUSerial As Boolean = False) As Integer
        Return Me.PacketSet(sPacket, ePacketType.Invalid, bACUSerial)
    End Function

    ''' <summary>
    ''' Returns the number of input bytes the frame occupies, or 0 when the header is bad, the
    ''' buffer is too short, the type is unknown or an exception occurs. In the last two cases
    ''' Status is also set to 10.
    ''' </summary>
    Public Function PacketSet(ByVal sPacket() As Byte, ByVal eForcedType As ePacketType, ByVal bACUSerial As Boolean) As Integer
        Try
            Dim oBuf As ByteArray = New ByteArray
            ' With bACUSerial True, unwrapping goes through ACUPacket.ReadSerial, otherwise
            ' through ACUPacket.Read. Either way, the raw bytes are used when ACUFrame is False.
            If bACUSerial Then
                If Me.ACUFrame Then
                    oBuf.Array = ACUPacket.ReadSerial(sPacket)
                Else
                    oBuf.Array = sPacket
                End If
            Else
                If Me.ACUFrame Then
                    oBuf.Array = ACUPacket.Read(sPacket)
                Else
                    oBuf.Array = sPacket
                End If
            End If

            ' Five bytes are the least any layout needs: three F1 markers, the type byte, and
            ' either a length byte or the first length byte.
            If oBuf.Len < 5 OrElse oBuf.ValueByte(0) <> &HF1 OrElse oBuf.ValueByte(1) <> &HF1 OrElse oBuf.ValueByte(2) <> &HF1 Then
                ' Bad header
                Return 0
            End If

            ' The type byte is read first and then overridden by a forced type, so a caller that
            ' has already classified the frame (for example through ReadFrame) can decode it even
            ' if byte 3 differs.
            Me.PacketType = CType(oBuf.ValueByte(3), ePacketType)
            If eForcedType <> ePacketType.Invalid Then
                ' packet type has already been found and given as parameter
                Me.PacketType = eForcedType
            End If
            Select Case Me.PacketType
                Case ePacketType.NormalReplyOld         ' SHOULD NOT BE USED (form of bad packet) !!!!
                    ' Short reply layout: the total size is the length byte at offset 4 plus the 5
                    ' header bytes, Status is at 5, the data length at 9 and the data at 13.
                    If oBuf.Len < 13 OrElse oBuf.ValueByte(4) + 5 > oBuf.Len Then Return 0
                    Me.Status = oBuf.ValueInt(5)
                    Me.Data = oBuf.ValueBytes(13, oBuf.ValueInt(9))
                    ' NO NEED TO EVALUATE EXACT LEN AS INFO DUPLICATED
                    If Me.ACUFrame Then Return sPacket.Length
                    Return oBuf.ValueByte(4) + 5

                ' A 161 type byte carries no body. Status becomes 1, Data is cleared and exactly
                ' the 5 header bytes are consumed.
                Case ePacketType.UnknownCommand         ' Special case
                    If oBuf.Len < 5 Then Return 0
                    Me.Status = 1
                    Me.Data = Nothing
                    Return 5

                Case ePacketType.NormalReply, ePacketType.NormalNewReply
                    If oBuf.Len < 13 OrElse oBuf.ValueByte(4) + 5 > oBuf.Len Then Return 0
                    Me.Status = oBuf.ValueInt(5)
                    Me.Data = oBuf.ValueBytes(13, oBuf.ValueInt(9))
                    If Me.ACUFrame Then Return sPacket.Length
                    Return oBuf.ValueByte(4) + 5

                ' Large layouts keep a four-byte length at offset 4, so the frame occupies that
                ' value plus the 8 bytes of marker, type and length. Offset 12 is not read here.
                Case ePacketType.NormalNewBig
                    If oBuf.Len < 24 OrElse oBuf.ValueInt(4) + 8 > oBuf.Len Then Return 0
                    Me.ApplicationType = oBuf.ValueInt(8)
                    Me.Command = oBuf.ValueInt(16)
                    Me.Data = oBuf.ValueBytes(24, oBuf.ValueInt(20))
                    If Me.ACUFrame Then Return sPacket.Length
                    Return oBuf.ValueInt(4) + 8

                ' Large reply: Status at 8, the data length at 12, data from 16. Example: a length
                ' of 12 means 20 bytes are consumed.
                Case ePacketType.NormalReplyBig
                    If oBuf.Len < 16 OrElse oBuf.ValueInt(4) + 8 > oBuf.Len Then Return 0
                    Me.Status = oBuf.ValueInt(8)
                    Me.Data = oBuf.ValueBytes(16, oBuf.ValueInt(12))
                    If Me.ACUFrame Then Return sPacket.Length
                    Return oBuf.ValueInt(4) + 8

                ' Short request layout written by PacketGet_0, 2 and 4: ApplicationType at 5, the
                ' zero at 9 is skipped, Command at 13, data length at 17 and data at 21. Example:
                ' a length byte of 26 consumes 31 bytes.
                Case ePacketType.Normal, ePacketType.NormalNew, ePacketType.LinkControl
                    If oBuf.Len < 21 OrElse oBuf.ValueByte(4) + 5 > oBuf.Len Then Return 0
                    Me.ApplicationType = oBuf.ValueInt(5)
                    Me.Command = oBuf.ValueInt(13)
                    Me.Data = oBuf.ValueBytes(21, oBuf.ValueInt(17))
                    If Me.ACUFrame Then Return sPacket.Length
                    Return oBuf.ValueByte(4) + 5

                ' The length check is made against sPacket rather than the unwrapped oBuf, and
                ' these cases return length + 8 whether or not ACUFrame is set.
                Case ePacketType.Big, ePacketType.BigLinkControl
                    If oBuf.Len < 24 OrElse oBuf.ValueInt(4) + 8 > sPacket.Length Then Return 0
                    Me.ApplicationType = oBuf.ValueInt(8)
                    Me.Connection = oBuf.ValueInt(12)
                    Me.Status = 0
                    Me.Command = oBuf.ValueInt(16)
                    Me.Data = oBuf.ValueBytes(24, oBuf.ValueInt(20))
					Return oBuf.ValueInt(4) + 8

                ' Reply form of the Big layout: offset 12 is read as Status and Connection is
                ' reset to 0.
                Case ePacketType.BigReply
                    If oBuf.Len < 24 OrElse oBuf.ValueInt(4) + 8 > sPacket.Length Then Return 0
                    Me.ApplicationType = oBuf.ValueInt(8)
                    Me.Connection = 0
                    Me.Status = oBuf.ValueInt(12)
                    Me.Command = oBuf.ValueInt(16)
                    Me.Data = oBuf.ValueBytes(24, oBuf.ValueInt(20))
					Return oBuf.ValueInt(4) + 8

                ' Tunnel requests overwrite this object's CommandNumber with the one at offset 8,
                ' replacing the value taken from the shared counter. Connection is at 16, Command
                ' at 20, data length at 24 and data at 28.
                Case ePacketType.Tunnel, ePacketType.TunnelNoReply
                    If oBuf.Len < 28 OrElse oBuf.ValueInt(4) + 8 > sPacket.Length Then Return 0
                    Me.CommandNumber = oBuf.ValueInt(8)
                    Me.ApplicationType = oBuf.ValueInt(12)
                    Me.Connection = oBuf.ValueInt(16)
                    Me.Status = 0
                    Me.Command = oBuf.ValueInt(20)
                    Me.Data = oBuf.ValueBytes(28, oBuf.ValueInt(24))
                    If Me.ACUFrame Then Return sPacket.Length
                    Return oBuf.ValueInt(4) + 8

                ' Like the Tunnel case, except that offset 16 is Status and Connection is cleared.
                Case ePacketType.TunnelReply
                    If oBuf.Len < 28 OrElse oBuf.ValueInt(4) + 8 > sPacket.Length Then Return 0
                    Me.CommandNumber = oBuf.ValueInt(8)
                    Me.ApplicationType = oBuf.ValueInt(12)
                    Me.Connection = 0
                    Me.Status = oBuf.ValueInt(16)
                    Me.Command = oBuf.ValueInt(20)
                    Me.Data = oBuf.ValueBytes(28, oBuf.ValueInt(24))
                    If Me.ACUFrame Then Return sPacket.Length
                    Return oBuf.ValueInt(4) + 8

                ' Same offsets as NormalNewBig.
                Case ePacketType.NoReply
                    If oBuf.Len < 24 OrElse oBuf.ValueInt(4) + 8 > oBuf.Len Then Return 0
					Me.ApplicationType = oBuf.ValueInt(8)
					Me.Command = oBuf.ValueInt(16)
                    Me.Data = oBuf.ValueBytes(24, oBuf.ValueInt(20))
                    If Me.ACUFrame Then Return sPacket.Length
					Return oBuf.ValueInt(4) + 8

                ' Decoded with the same offsets as the short Normal layout.
                Case ePacketType.Reset
                    If oBuf.Len < 21 OrElse oBuf.ValueByte(4) + 5 > oBuf.Len Then Return 0
                    Me.ApplicationType = oBuf.ValueInt(5)
                    Me.Command = oBuf.ValueInt(13)
                    Me.Data = oBuf.ValueBytes(21, oBuf.ValueInt(17))
                    If Me.ACUFrame Then Return sPacket.Length
                    Return oBuf.ValueByte(4) + 5

                ' Unknown types, including 5 and 14 to 17, mark Status 10 and fall through to
                ' return 0.
                Case Else
                    Me.Status = 10
            End Select
            Return 0
        Catch
            Me.Status = 10
            Return 0
        End Try
    End Function

    ' returns length of frame (sFrame), or negative value or 0 on failure
    ' See ManCommand.ePacketType.xxx for the values of the returned ePacketType
    Public Shared Function ReadFrame(ByRef ePacketType As ePacketType, ByRef sFrame() As Byte, ByVal sData() As Byte) As Integer
        ' Returns the bytes consumed and the payload in sFrame when a complete frame is found, 0
        ' when more bytes are needed, and 1 when the leading data cannot be a valid frame.
        Try
            sFrame = Nothing
            ePacketType = ManCommand.ePacketType.Invalid  ' so that will give an error if set within Catch
            ' An empty or Nothing buffer means "wait for more data", not corruption.
            If sData Is Nothing OrElse sData.Length < 1 Then Return 0
            Dim iLen As Integer
            Dim bType As Byte
            ' A leading 2 byte selects the ACU-wrapped form, whose type byte sits at offset 4, one
            ' later than in the raw form.
            If sData(0) = 2 Then
                ' then ACUFrame
                If sData.Length >= 2 Then If sData(1) <> &HF1 Then Return 1 ' Since 2nd byte is not F1, error (frame mandatorily valid)
                ' Each marker byte is checked only once it has arrived, so a partial prefix such
                ' as 2, F1 still returns 0 (wait) rather than 1.
                If sData.Length >= 3 Then If sData(2) <> &HF1 Then Return 1 ' Since 3rd byte is not F1, error (frame mandatorily valid)
                If sData.Length >= 4 Then If sData(3) <> &HF1 Then Return 1 ' Since 4th byte is not F1, error (frame mandatorily valid)
                ' Even with four valid bytes, the type byte is still needed before the frame can
                ' be judged.
                If sData.Length < 5 Then Return 0 ' The frame may be valid but length is not sufficient to determine the packet type
                ' is the packet type recognized ?
                Select Case sData(4)
                    ' Only these type bytes are accepted in ACU frames. Types 8 and above, apart
                    ' from the case below, are rejected with 1.
                    Case 0, 1, 2, 4, 6, 7, &HA1
						' OK
                        ePacketType = CType(sData(4), ManCommand.ePacketType)
					' A 10 byte at offset 4 is accepted only when followed by 3, and is then
					' reported as NormalNewReply.
					Case &H10
                        ' SPECIAL CASE
                        If sData.Length < 6 Then Return 0
                        If sData(5) <> 3 Then Return 1   ' Not recognized!
                        ePacketType = ManCommand.ePacketType.NormalNewReply ' = 3
                    Case Else
                        ' Packet type not recognized
                        Return 1
                End Select
                ' Passing True asks ACUPacket.Read for the full frame. A positive result is
                ' returned as-is, without rechecking the inner header.
                iLen = ACUPacket.Read(sFrame, sData, True)
                If iLen > 0 Then Return iLen   ' iLen might be <0 or =0 <- NO MORE CHECK OF CORRECTNESS of frame
                ' Check length
                Dim tmp_sFrame() As Byte
                ' no need to remove serial escape as it would be detected from the header (F1F1F1XX)
                iLen = ACUPacket.Read(tmp_sFrame, sData, False)  ' careful, test done below
                ' When the frame is not yet complete, a partial read is compared with its declared
                ' size. More bytes than declared (declared length + 8 for the two Big types,
                ' length byte + 5 otherwise) means the frame is corrupt and returns 1. Anything
                ' shorter returns 0 to wait for more data.
                If tmp_sFrame.Length >= 5 Then
                    If ePacketType = ManCommand.ePacketType.NormalNewBig OrElse ePacketType = ManCommand.ePacketType.NormalReplyBig Then
                        If GeneralConvert.Bytes2Int(tmp_sFrame, True, 4) + 8 < tmp_sFrame.Length Then Return 1
                    Else
                        If tmp_sFrame(4) + 5 < tmp_sFrame.Length Then Return 1
                    End If
                End If
                Return 0
            ElseIf sData(0) = &HF1 Then
                ' not ACUFrame and F1F1F1<8 to 17>
                If sData.Length < 5 Then Return 0
                ' Unlike the ACU branch, the raw branch waits for five bytes before checking the
                ' markers, then rejects at once.
                If sData(1) <> &HF1 OrElse sData(2) <> &HF1 Then Return 1
                bType = sData(3)
                ' Only types 8 to 17, the four-byte-length layouts, are framed here. Short types
                ' arriving without ACU wrapping are reported as unrecognised.
                If bType >= 8 AndAlso bType <= 17 Then
                    ' Eight bytes are needed to read the four-byte length at offset 4.
                    If sData.Length < 8 Then Return 0
                    iLen = GeneralConvert.Bytes2Int(sData, True, 4)
                    ' Example: a length of 40 needs 48 bytes. With fewer, 0 is returned and sFrame
                    ' stays Nothing.
                    If sData.Length < iLen + 8 Then Return 0
                    ' sFrame receives only the iLen bytes after the 8-byte marker, type and length
                    ' header. For iLen 0, ReDim to -1 yields an empty array.
                    ReDim sFrame(iLen - 1)
                    Array.Copy(sData, 8, sFrame, 0, iLen)
                    ePacketType = CType(sData(3), ManCommand.ePacketType)
                    ' The returned count includes the 8 header bytes, so the caller can skip
                    ' exactly this many bytes of sData.
                    Return iLen + 8
                Else
                    ' Packet type not recognized
                    Return 1
                End If
            Else
                ' Data not recognized. Then considered corrupted
                Return 1
            End If
        Catch
            ' Any exception, such as reading past the buffer, is reported as corrupt data with 1,
            ' and ePacketType keeps Invalid unless it was set before the failure.
            Return 1 ' part of the false item or corrupted frame
        End Try
    End Function

#End Region

End Class
