Imports IKS.DTM.PrivateFunctions

''' <summary>
''' The export/import file: a header (file identification, file comment, device description,
''' the three firmware versions and the serial number, each a length-prefixed string) followed
''' by record blocks as CRecordsDataBlock builds them (configuration, conversion table, empty
''' spectrum, comment). Reading walks the blocks by BlockLength and stops at an invalid one.
''' </summary>
Friend Class CRecordsFile

    ''' <summary>
    ''' These are indexes into a_args where each block's parameters begin, passed to
    ''' CRecordsDataBlock.Init. Arguments 0 to 3 come before them and form the device id written
    ''' into the header.
    ''' </summary>
    Private Const CFG_PRMS_OFFSET As Integer = 4
    Private Const CONVERSION_PRMS_OFFSET As Integer = 46
    Private Const ES_HEX_OFFSET As Integer = 136

    ''' <summary>
    ''' After OpenRecords succeeds, this stream stays open for reading, shared with other readers,
    ''' until Close releases it.
    ''' </summary>
    Private m_Stream As IO.FileStream

    Private m_FileId As String = ""
    Private m_FileComment As String = ""
    Private m_DeviceDescription As String = ""
    Private m_DeviceId As CDeviceTrendStructures.SDeviceID
    Private m_CommentData As String = ""
    Private m_Configuration As CDeviceTrendStructures.SConfiguration
    Private m_Conversion As CDeviceTrendStructures.SConversion
    Private m_EmptySpectrum As CDeviceTrendStructures.SEmptySpectrum

    ''' <summary>
    ''' a_Header holds the file identification, the file comment and the device description.
    ''' The device id comes from a_args 0 to 3.
    ''' </summary>
    Friend Sub ExportData(ByVal a_FileName As String, ByVal a_Header() As String, ByVal a_Comment As String, ByVal a_args() As IFunctionArgument)
        ' The four blocks are built in this order: configuration, conversion table, empty spectrum
        ' and comment. The file stores them in the same order.
        Dim l_Blocks(3) As CRecordsDataBlock
        Dim l_Block As CRecordsDataBlock
        Dim l_Data() As Byte = Nothing
        Dim l_fs As IO.FileStream
        Dim l_Writer As IO.BinaryWriter
        Dim l_i As Integer

        l_Blocks(0) = New CRecordsDataBlock
        l_Blocks(0).Init(CRecordsDataBlock.eBlockID.ConfigurationData, Date.Now, a_args, CFG_PRMS_OFFSET)
        l_Blocks(1) = New CRecordsDataBlock
        l_Blocks(1).Init(CRecordsDataBlock.eBlockID.ConversionData, Date.Now, a_args, CONVERSION_PRMS_OFFSET)
        l_Blocks(2) = New CRecordsDataBlock
        l_Blocks(2).Init(CRecordsDataBlock.eBlockID.EmptySpectrumData, Date.Now, a_args, ES_HEX_OFFSET)
        l_Blocks(3) = New CRecordsDataBlock
        l_Blocks(3).Init(CRecordsDataBlock.eBlockID.CommentData, a_Comment)
        ' A block its builder rejected fails the export before the file is touched: the file
        ' could not be read back without it.
        For Each l_Block In l_Blocks
            If l_Block.IsBlockInvalid Then Throw New IO.InvalidDataException("A block of the export is invalid.")
        Next

        ' FileMode.Create replaces an existing file with the same name, so the old content is lost
        ' once this line runs.
        l_fs = New IO.FileStream(a_FileName, IO.FileMode.Create, IO.FileAccess.Write)
        Try
            l_Writer = New IO.BinaryWriter(l_fs)
            ' BinaryWriter.Write(String) writes a length prefix and then the UTF-8 text.
            ' OpenRecords reads the strings back with ReadString in exactly this order, so the
            ' order of these seven strings must not change.
            l_Writer.Write(a_Header(0))
            l_Writer.Write(a_Header(1))
            l_Writer.Write(a_Header(2))
            ' Arguments 0 to 3 are read back in order as the converter firmware, sensor firmware,
            ' HMI firmware and serial number.
            For l_i = 0 To 3
                l_Writer.Write(a_args(l_i).Value)
            Next
            For Each l_Block In l_Blocks
                ' Only the bytes of a block whose GetBlockData returns True are written. No length
                ' or separator is added here, so reading relies on each block's own BlockLength.
                If l_Block.GetBlockData(l_Data) Then
                    l_Writer.Write(l_Data)
                End If
            Next
            l_Writer.Flush()
        Finally
            ' Disposing the stream closes the file even when a write throws. The writer itself is
            ' not disposed; its Flush above pushes the data out first.
            l_fs.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the header and the blocks. False when the file cannot be opened, its header not read, or
    ''' a configuration, conversion or empty spectrum block is missing: the structures its caller checks.
    ''' </summary>
    Friend Function OpenRecords(ByVal a_FileName As String, ByVal a_env As IAppEnvironment) As Boolean
        Dim l_Block As CRecordsDataBlock
        Dim l_Comment As CRecordsDataBlock.T_COMMENT_DATA
        Dim l_Offset As Integer
        ' This array is indexed by block id from 0 up to EmptySpectrumData. The check before it is
        ' set keeps any larger id out of range.
        Dim l_Found(CRecordsDataBlock.eBlockID.EmptySpectrumData) As Boolean
        Dim l_Reader As IO.BinaryReader

        Try
            m_Stream = New IO.FileStream(a_FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' leaveOpen True keeps m_Stream usable after the reader, because the blocks are read
            ' from the same stream by CRecordsDataBlock.Init.
            l_Reader = New IO.BinaryReader(m_Stream, System.Text.Encoding.UTF8, True)
            m_FileId = l_Reader.ReadString()
            m_FileComment = l_Reader.ReadString()
            m_DeviceDescription = l_Reader.ReadString()
            m_DeviceId.FirmwareVersionConverter = l_Reader.ReadString()
            m_DeviceId.FirmwareVersionSensor = l_Reader.ReadString()
            m_DeviceId.FirmwareVersionHMI = l_Reader.ReadString()
            m_DeviceId.ConvertSerNum = l_Reader.ReadString()
            ' The first block starts right after the last header string.
            l_Offset = CInt(m_Stream.Position)
        Catch ex As Exception
            Me.Close()
            Return False
        End Try

        ' Blocks are visited by their offsets until the end of the file. At the first invalid
        ' block the walk stops, and anything after it is ignored.
        Do While l_Offset < m_Stream.Length
            l_Block = New CRecordsDataBlock
            l_Block.Init(m_Stream, l_Offset)
            If l_Block.IsBlockInvalid Then Exit Do
            l_Block.OffsetInFile = l_Offset
            ' A block id that appears twice is simply marked again, and its data in the Select
            ' below overwrites the earlier block's data.
            If l_Block.BlockId <= CRecordsDataBlock.eBlockID.EmptySpectrumData Then l_Found(l_Block.BlockId) = True

            Select Case l_Block.BlockId
                Case CRecordsDataBlock.eBlockID.ConfigurationData
                    l_Block.GetBlockData(m_Configuration)
                Case CRecordsDataBlock.eBlockID.ConversionData
                    l_Block.GetBlockData(m_Conversion)
                Case CRecordsDataBlock.eBlockID.EmptySpectrumData
                    l_Block.GetBlockData(m_EmptySpectrum)
                Case CRecordsDataBlock.eBlockID.CommentData
                    If l_Block.GetBlockData(l_Comment) Then m_CommentData = l_Comment.TextString
            End Select

            ' The next block begins right after this one.
            l_Offset += l_Block.BlockLength
        Loop

        ' The comment block is optional: without it, CommentData stays empty and the open still
        ' succeeds.
        If Not (l_Found(CRecordsDataBlock.eBlockID.ConfigurationData) And l_Found(CRecordsDataBlock.eBlockID.ConversionData) And l_Found(CRecordsDataBlock.eBlockID.EmptySpectrumData)) Then
            Me.Close()
            Return False
        End If
        ' On success the stream stays open, so the caller must call Close when done.
        Return True
    End Function

    Friend Sub Close()
        ' Once m_Stream is cleared, a further Close call does nothing.
        If m_Stream IsNot Nothing Then
            m_Stream.Close()
            m_Stream = Nothing
        End If
    End Sub

    Friend ReadOnly Property FileId() As String
        Get
            Return m_FileId
        End Get
    End Property

    Friend ReadOnly Property FileComment() As String
        Get
            Return m_FileComment
        End Get
    End Property

    Friend ReadOnly Property DeviceDescription() As String
        Get
            Return m_DeviceDescription
        End Get
    End Property

    Friend ReadOnly Property CommentData() As String
        Get
            Return m_CommentData
        End Get
    End Property

    ''' <summary>
    ''' These device id values come from the header that the last OpenRecords call read.
    ''' </summary>
    Friend ReadOnly Property ReadFirmwareVersionConverter() As String
        Get
            Return m_DeviceId.FirmwareVersionConverter
        End Get
    End Property

    Friend ReadOnly Property ReadFirmwareVersionSensor() As String
        Get
            Return m_DeviceId.FirmwareVersionSensor
        End Get
    End Property

    Friend ReadOnly Property ReadFirmwareVersionHMI() As String
        Get
            Return m_DeviceId.FirmwareVersionHMI
        End Get
    End Property

    Friend ReadOnly Property ReadDeviceSerialNumber() As String
        Get
            Return m_DeviceId.ConvertSerNum
        End Get
    End Property

    ''' <summary>
    ''' The three structures hold whatever the last block of each kind filled in. OpenRecords
    ''' returns False if any of these blocks was not found.
    ''' </summary>
    Friend ReadOnly Property Configuration() As CDeviceTrendStructures.SConfiguration
        Get
            Return m_Configuration
        End Get
    End Property

    Friend ReadOnly Property Conversion() As CDeviceTrendStructures.SConversion
        Get
            Return m_Conversion
        End Get
    End Property

    Friend ReadOnly Property EmptySpectrum() As CDeviceTrendStructures.SEmptySpectrum
        Get
            Return m_EmptySpectrum
        End Get
    End Property

End Class
