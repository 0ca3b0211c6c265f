Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The 36-byte header of a package or kit: signature, pac_version and the number of items.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
Public Class PAC_HEADER
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)>
    Public signature As String = ""
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)>
    Public pac_version As String = ""
    Public items As Integer

    Public Function GetBytes() As Byte()
        ' Thirty-six zeroed bytes. Text shorter than its 16-byte field leaves trailing zeros,
        ' which AsciiField strips when the header is read back.
        Dim buf(35) As Byte
        Encoding.ASCII.GetBytes(signature, 0, signature.Length, buf, 0)
        Encoding.ASCII.GetBytes(pac_version, 0, pac_version.Length, buf, 16)
        ' BitConverter uses the machine's byte order, the same order PacData uses to read the
        ' count at byte 32.
        BitConverter.GetBytes(items).CopyTo(buf, 32)
        Return buf
    End Function
End Class

''' <summary>
''' One 32-byte directory entry. offset counts from the start of the data area, and each item's
''' data is padded with zeros to the next multiple of 512 bytes.
''' </summary>
Public Class PAC_DATA_INFO
    ''' <summary>
    ''' Values are counted from BOOTLOADER = 1, so OSIMAGE is 2, REGULATORY 8 and
    ''' PAC_MASTER_KIND_FILE 10. Each is stored as an Int32 at the start of an entry.
    ''' </summary>
    Public Enum DataKind As Integer
        BOOTLOADER = 1
        OSIMAGE
        OPNSTD
        WLANFW
        SCANNERFW
        SCANNERFW_BIG
        SCANNERFW_BOOSTER
        REGULATORY
        PAC_MASTER_KIND_CLONESET
        PAC_MASTER_KIND_FILE
    End Enum
    Public Const SIZE As Integer = 32
    Private Const BLOCK_SIZE As Integer = 512

    Public kind As DataKind
    Public version As String
    Public offset As Integer
    Public length As Integer
    Public checksum As UInt32

    ''' <summary>
    ''' offset is not set here and stays 0 until assigned, as the parser does right after
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal _kind As DataKind, ByVal _version As String, ByVal _length As Integer, ByVal _checksum As UInt32)
        kind = _kind
        version = _version
        length = _length
        checksum = _checksum
    End Sub

    Public Function GetBytes() As Byte()
        ' Entry layout: kind at byte 0, version as 16 ASCII bytes at 4, offset at 20, length at
        ' 24, checksum at 28.
        Dim buf(SIZE - 1) As Byte
        BitConverter.GetBytes(CInt(kind)).CopyTo(buf, 0)
        Encoding.ASCII.GetBytes(version, 0, version.Length, buf, 4)
        BitConverter.GetBytes(offset).CopyTo(buf, 20)
        BitConverter.GetBytes(length).CopyTo(buf, 24)
        BitConverter.GetBytes(checksum).CopyTo(buf, 28)
        Return buf
    End Function

    Public Function GetPaddingBytes() As Byte()
        ' Mod binds tighter than minus. For length 1000: 1000 Mod 512 = 488, then 512 - 488 = 24,
        ' and 24 Mod 512 = 24, so 24 zero bytes bring the item to 1024. For length 1024 the result
        ' is 0, and New Byte(-1) is an empty array.
        Return New Byte((BLOCK_SIZE - length Mod BLOCK_SIZE) Mod BLOCK_SIZE - 1) {}
    End Function
End Class

''' <summary>
''' The 24 bytes that begin a kit's clone-set item: the kit's serial number and when it was made.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure KitInfo
    ''' <summary>
    ''' The 16-byte serial number is followed by the date (Int16 year, byte month, byte day) and
    ''' then the time (hour, minute and second bytes).
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
    Public serialNo() As Byte
    Public stDate As KitDate
    Public stTime As KitTime

    <StructLayout(LayoutKind.Sequential)>
    Public Structure KitDate
        Public da_year As Int16
        Public da_mon As Byte
        Public da_day As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure KitTime
        Public ti_hour As Byte
        Public ti_min As Byte
        Public ti_sec As Byte
    End Structure
End Structure

''' <summary>
''' A package (.PAC) or kit (.KIT) read from its bytes. A file that is not one gives readable
''' False and never throws.
''' </summary>
Public Class PacData
    ''' <summary>
    ''' Holds the whole input even when parsing fails, so FormMain can keep the image of any package
    ''' that passed.
    ''' </summary>
    Public pacImage() As Byte
    Public pacHead As New PAC_HEADER
    Public readable As Boolean = False
    Public isCheckSumCollect As Boolean = False
    Private itemInfos As New List(Of PAC_DATA_INFO)
    Private itemData As New List(Of Byte())

    Public Sub New(ByVal bytes() As Byte)
        Me.New(bytes, "OPTO.PAC.1")
    End Sub

    Public Sub New(ByVal bytes() As Byte, ByVal signature As String)
        pacImage = bytes
        ' With under 36 bytes there is no header to read, so the header fields keep their empty
        ' defaults.
        If bytes Is Nothing OrElse bytes.Length < 36 Then Return
        pacHead.signature = AsciiField(bytes, 0, 16)
        pacHead.pac_version = AsciiField(bytes, 16, 16)
        pacHead.items = BitConverter.ToInt32(bytes, 32)
        ' On a signature mismatch the header fields are filled but readable stays False.
        If pacHead.signature <> signature Then Return
        ' Computed in Long so a huge item count cannot overflow. For example, 100 items give 36 +
        ' 3200 = 3236, where the item data begins.
        Dim dataStart As Long = 36 + CLng(pacHead.items) * PAC_DATA_INFO.SIZE
        If pacHead.items < 0 Or dataStart > bytes.Length Then Return

        Dim sumsMatch As Boolean = True
        For i As Integer = 0 To pacHead.items - 1
            Dim pos As Integer = 36 + i * PAC_DATA_INFO.SIZE
            Dim info As New PAC_DATA_INFO(CType(BitConverter.ToInt32(bytes, pos), PAC_DATA_INFO.DataKind),
                                          AsciiField(bytes, pos + 4, 16),
                                          BitConverter.ToInt32(bytes, pos + 24),
                                          BitConverter.ToUInt32(bytes, pos + 28))
            info.offset = BitConverter.ToInt32(bytes, pos + 20)
            ' Because dataStart is Long, the end of the item is summed in Long. An entry that
            ' reaches past the input stops parsing with readable False, keeping the items already
            ' added.
            If info.offset < 0 Or info.length < 0 OrElse dataStart + info.offset + info.length > bytes.Length Then Return
            ' A length of 0 gives an empty array, whose checksum is 0.
            Dim data(info.length - 1) As Byte
            Array.Copy(bytes, dataStart + info.offset, data, 0, info.length)
            Dim sum As UInt32 = 0
            For Each b As Byte In data
                ' A byte sum modulo 2^32, taken in ULong so it cannot overflow. For example, a
                ' running 0xFFFFFFFF plus 2 becomes 1.
                sum = CUInt((CULng(sum) + b) And &HFFFFFFFFUL)
            Next
            ' A mismatch does not stop parsing. The package is still readable with
            ' isCheckSumCollect False, which FormMain reports as a checksum error.
            If sum <> info.checksum Then sumsMatch = False
            itemInfos.Add(info)
            itemData.Add(data)
        Next
        ' With zero items the loop is skipped, and the data is readable with matching sums.
        isCheckSumCollect = sumsMatch
        readable = True
    End Sub

    Private Shared Function AsciiField(ByVal bytes() As Byte, ByVal pos As Integer, ByVal length As Integer) As String
        ' Fields are zero-padded to their fixed width, so trailing NULs are removed. Other bytes
        ' outside ASCII are decoded as "?".
        Return Encoding.ASCII.GetString(bytes, pos, length).TrimEnd(Chr(0))
    End Function

    Public Function itemInfoOf(ByVal kind As PAC_DATA_INFO.DataKind) As PAC_DATA_INFO
        ' The first item of that kind, or Nothing. itemOf uses the same index because itemInfos
        ' and itemData are filled together, one entry per item.
        Dim i As Integer = itemInfos.FindIndex(Function(x) x.kind = kind)
        Return If(i < 0, Nothing, itemInfos(i))
    End Function

    Public Function itemOf(ByVal kind As PAC_DATA_INFO.DataKind) As Byte()
        Dim i As Integer = itemInfos.FindIndex(Function(x) x.kind = kind)
        Return If(i < 0, Nothing, itemData(i))
    End Function

    Public Function itemTotalSizeOf(ByVal kind As PAC_DATA_INFO.DataKind) As Integer
        ' Adds the lengths of every item of that kind; 0 when there are none.
        Return itemInfos.Where(Function(x) x.kind = kind).Sum(Function(x) x.length)
    End Function
End Class
