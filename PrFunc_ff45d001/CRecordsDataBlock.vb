' Builds, checks and decodes binary record blocks, each made of a 16-byte header (block id, time
' stamp and data length) followed by a data portion. Every Init overload ends in CreateBlock,
' whether the bytes come from an array, a file stream, a string or a list of function arguments.
' CreateBlock reads the header, applies the length rules for the block's type and copies the data
' portion into m_DataPortion. Any failure along the way leaves m_BlockInvalid set. The
' GetBlockData overloads then either write the whole block back out as bytes or decode its data
' portion into a typed structure, after first checking that the block is valid and has the
' expected id.
Imports IKS.DTM.PrivateFunctions

Friend Class CRecordsDataBlock

    ''' <summary>
    ''' Header size in bytes, matching the eHeader_BLOCK offsets: 2 + 4 + 4 + 2 + 4 = 16.
    ''' </summary>
    Private Const BLOCK_HEADER_LENGTH As Integer = 16
    ''' <summary>
    ''' Exact data-portion size a configuration block must have; the last field is written at offset
    ''' 106 as four bytes, so it ends at 110.
    ''' </summary>
    Private Const CONFIG_BLOCK_LENGTH As Integer = 110
    ''' <summary>
    ''' Largest point count a conversion block may hold. It also fixes the argument layout in
    ''' eConversionData, where volume values start 30 argument slots after level values.
    ''' </summary>
    Private Const MAXI_POINT_NUMBER_IN_CONVERSION_TABLE As Integer = 30
    ''' <summary>
    ''' Used as the upper bound of a ReDim, so the buffer it sizes holds 139 bytes (offsets 0 to
    ''' 138).
    ''' </summary>
    Private Const SIZE_OF_NUMERIC_AND_ANALOG_DATA As Integer = 138
    ''' <summary>
    ''' Number of spectrum elements copied out of an analysis block by the SAnalogSignal overload.
    ''' </summary>
    Private Const SIZE_SPECTRUM As Integer = 1024

    ''' <summary>
    ''' Byte offsets of the header fields from the block start: id (2 bytes), milliseconds (4), days
    ''' (4), data length (2) and an unused field (4).
    ''' </summary>
    Private Enum eHeader_BLOCK
        BlockIdentification = 0
        TimeStamp_ms = 2
        TimeStamp_Date = 6
        DataLength = 10
        Unused = 12
    End Enum

    ''' <summary>
    ''' Argument indexes relative to a_off for the conversion Init overload, not byte offsets. Level
    ''' values take indexes 3 to 32 and volume values 33 to 62, whatever the actual point count.
    ''' </summary>
    Private Enum eConversionData
        Points = 0
        LevelUnit = 1
        VolumeUnit = 2
        LevelValues = 3
        VolumeValues = MAXI_POINT_NUMBER_IN_CONVERSION_TABLE + 3
    End Enum

    Private m_RC As New CRawConv

#Region "Interface types"
    ''' <summary>
    ''' Values stored in the first two header bytes. CreateBlock marks a block with any other id as
    ''' invalid.
    ''' </summary>
    Friend Enum eBlockID
        ConfigurationData = 0
        ConversionData = 1
        EmptySpectrumData = 2
        AnalisisData = 8
        CommentData = 16
        LinkData = 256
    End Enum

    ''' <summary>
    ''' Argument indexes relative to a_off for the configuration Init overload. A member's position
    ''' picks which argument is read, so inserting or reordering members shifts every later
    ''' argument. Byte positions in the data portion are hard-coded separately in Init.
    ''' </summary>
    Friend Enum eCfgData
        Tag
        LengthUnit
        ConversionUnit
        DisplayLanguage
        DisplayLengthUnit
        DisplayVolumeUnit
        OutputFct
        OutputRange
        OutputErrorDelay
        MeasuringMode
        TankType
        AntennaType
        PipeEnable
        OverfillDetectionEnable
        MultipleReflectionEnable
        EmptySpectrumEnable
        PeakLostAlarm
        TemperatureAlarm
        OverfillAlarm
        MiniAmplitudeRequired
        MaxiAmplitudeRequired
        MiniPeakRequired
        TankHeight
        TimeConstant
        CurrentScale_Min
        CurrentScale_Max
        AntennaExtension
        DistancePiece
        BlockingDistance
        PipeDiameter
        PipeHeight
        TracingVelocity
        EpsilonRProduct
        CorrectionOffset
        CorrectionFactor
        OverfillDetectionThreshold
        MiniPlausibleWindow
        MiniSweepFrequency
        MaxiSweepFrequency
        MaxiTankHeight
        MiniStillwell
        MaxiStillwell
    End Enum


    Friend Structure T_BLOCK
        Dim Header As T_BLOCK_HEADER
        Dim DataPortion() As Byte
    End Structure

    Friend Structure T_BLOCK_HEADER
        Dim BlockIdentification As Short
        Dim TimeStamp_ms As Integer
        Dim TimeStamp_days As Integer
        Dim DataLength As Short
        Dim Unused As Integer
    End Structure

    Friend Structure T_COMMENT_DATA
        Dim TextString As String
    End Structure

    Friend Structure T_CONVERSION_DATA
        Dim PointsNum As Byte
        Dim LengthUnit As UShort
        Dim VolumeUnit As UShort
        Dim Level() As Single
        Dim Volume() As Single
    End Structure

    Friend Structure T_LINK_DATA
        Dim FileName As String
    End Structure
#End Region

    ''' <summary>
    ''' Starts True so that a block which was never initialised reports itself invalid. CreateBlock
    ''' clears it on entry and sets it again on any failed check.
    ''' </summary>
    Private m_BlockInvalid As Boolean = True
    Private m_StartOffsetInFile As Integer
    ''' <summary>
    ''' Decoded header of the current block. After a successful CreateBlock, its DataLength equals
    ''' m_DataPortion.Length.
    ''' </summary>
    Private m_BlockHeader As T_BLOCK_HEADER
    ''' <summary>
    ''' Copy of the data bytes that follow the header; all GetBlockData decoders read from this
    ''' array.
    ''' </summary>
    Private m_DataPortion() As Byte

    Public Sub New()
    End Sub

    Friend Property OffsetInFile() As Integer
        Get
            Return m_StartOffsetInFile
        End Get
        Set(ByVal value As Integer)
            m_StartOffsetInFile = value
        End Set
    End Property

    Friend ReadOnly Property IsBlockInvalid() As Boolean
        Get
            Return m_BlockInvalid
        End Get
    End Property

    ''' <summary>
    ''' Full size of the block as written by GetBlockData(byte()); for example, a configuration
    ''' block gives 16 + 110 = 126. Returns 0 for an invalid block.
    ''' </summary>
    Friend ReadOnly Property BlockLength() As Integer
        Get
            If m_BlockInvalid = False Then
                Return BLOCK_HEADER_LENGTH + _
                        m_DataPortion.Length
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' An invalid block returns 0, which is the same value as ConfigurationData, so callers must
    ''' check IsBlockInvalid before trusting the id.
    ''' </summary>
    Friend ReadOnly Property BlockId() As eBlockID
        Get
            If m_BlockInvalid = False Then
                Return m_BlockHeader.BlockIdentification
            Else
                Return eBlockID.ConfigurationData
            End If
        End Get
    End Property

    ''' <summary>
    ''' Converts between a Date and the two header time fields. Setting it changes what
    ''' GetBlockData(byte()) writes, since that method rebuilds the header from these fields.
    ''' </summary>
    Friend Property TimeStamp() As Date
        Get
            Return GetTimeStamp_Date(m_BlockHeader.TimeStamp_days, m_BlockHeader.TimeStamp_ms)
        End Get
        Set(ByVal value As Date)
            m_BlockHeader.TimeStamp_ms = GetTimeStamp_ms(value)
            m_BlockHeader.TimeStamp_days = GetTimeStamp_days(value)
        End Set
    End Property

    Friend Property TimeStamp_ms() As Integer
        Get
            Return m_BlockHeader.TimeStamp_ms
        End Get
        Set(ByVal value As Integer)
            m_BlockHeader.TimeStamp_ms = value
        End Set
    End Property

    Friend Property TimeStamp_days() As Integer
        Get
            Return m_BlockHeader.TimeStamp_days
        End Get
        Set(ByVal value As Integer)
            m_BlockHeader.TimeStamp_days = value
        End Set
    End Property


    ''' <summary>
    ''' Parses a block that starts at a_Off inside a_arr, so one array can hold several consecutive
    ''' blocks.
    ''' </summary>
    Public Sub Init(ByVal a_arr() As Byte, ByVal a_Off As Integer)
        CreateBlock(a_arr, a_Off)
    End Sub

    ''' <summary>
    ''' Reads the header first to learn the data length, then reads exactly that many data bytes.
    ''' Any exception, or a Read call that returns fewer bytes than asked for, leaves the block
    ''' invalid.
    ''' </summary>
    Public Sub Init(ByVal fs As IO.FileStream, ByVal a_Off As Integer)
        Try
            Dim l_bHeader(BLOCK_HEADER_LENGTH - 1) As Byte, l_int16 As Int16
            fs.Position = a_Off
            If fs.Read(l_bHeader, 0, BLOCK_HEADER_LENGTH) < BLOCK_HEADER_LENGTH Then Throw New IO.EndOfStreamException
            ' The data length taken from the header decides how far the buffer grows. Preserve
            ' keeps the header bytes so that CreateBlock can parse the whole block from offset 0.
            l_int16 = BitConverter.ToInt16(l_bHeader, eHeader_BLOCK.DataLength)
            ReDim Preserve l_bHeader(BLOCK_HEADER_LENGTH + l_int16 - 1)
            fs.Position = a_Off + BLOCK_HEADER_LENGTH
            If fs.Read(l_bHeader, BLOCK_HEADER_LENGTH, l_int16) < l_int16 Then Throw New IO.EndOfStreamException
            CreateBlock(l_bHeader, 0)
        Catch ex As Exception
            CreateBlock(Nothing, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a block whose data portion is the raw characters of a_str, time-stamped with the
    ''' current time. For example, "AB" gives DataLength 2 and an array of 19 bytes: a 16-byte
    ''' header, 2 data bytes and one trailing zero.
    ''' </summary>
    Public Sub Init(ByVal a_BlockType As eBlockID, ByVal a_str As String)
        Dim l_bFinalArray() As Byte
        Dim l_TimeStamp As Date
        Dim l_len As Integer

        l_TimeStamp = Date.Now
        l_len = a_str.Length
        ReDim Preserve l_bFinalArray(BLOCK_HEADER_LENGTH + l_len)
        ' Short has no matching SetDataToArray overload, so it widens to the Integer overload and
        ' writes four bytes. The next field's write overwrites the two extra bytes, which is why
        ' these header writes must stay in ascending offset order.
        SetDataToArray(l_bFinalArray, eHeader_BLOCK.BlockIdentification, CShort(a_BlockType))
        SetDataToArray(l_bFinalArray, eHeader_BLOCK.TimeStamp_ms, GetTimeStamp_ms(l_TimeStamp))
        SetDataToArray(l_bFinalArray, eHeader_BLOCK.TimeStamp_Date, GetTimeStamp_days(l_TimeStamp))
        ' Also goes through the four-byte Integer overload, so the extra two bytes land at header
        ' offsets 12 and 13 inside the unused field; they are zero for any non-negative length.
        SetDataToArray(l_bFinalArray, eHeader_BLOCK.DataLength, CShort(l_len))
        ' The field length equals the string length, so no padding is added. A character above 255
        ' makes the whole copy be skipped, leaving those bytes zero.
        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH, a_str, l_len)
        ' This zero lies one byte past DataLength; CreateBlock copies only DataLength bytes, so it
        ' never becomes part of the data portion.
        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + l_len, CByte(0))
        CreateBlock(l_bFinalArray, 0)
    End Sub

    ''' <summary>
    ''' A Nothing string, a failed conversion or any exception leaves the block invalid.
    ''' Empty-spectrum blocks convert the string with GetES; every other id goes through GetAD.
    ''' </summary>
    Public Sub Init(ByVal a_BlockType As eBlockID, _
                    ByVal a_TimeStamp As Date, _
                    ByVal a_str As String)
        Dim l_bFinalArray() As Byte
        Dim l_FBT As New CFBT_2
        Dim l_bEmptySpectrum() As Byte

        Try
            If _
            (a_str IsNot Nothing) Then
                If a_BlockType = eBlockID.EmptySpectrumData Then
                    If a_str <> "" Then
                        If l_FBT.GetES(l_bEmptySpectrum, a_str) = False Then

                            CreateBlock(Nothing, 0)
                            Exit Sub
                        End If
                    Else
                        ' An empty string gives 20 zero bytes, which is the smallest data length
                        ' CreateBlock accepts for an empty-spectrum block.
                        ReDim l_bEmptySpectrum(19)
                    End If
                Else
                    ' Any id other than EmptySpectrumData is converted by GetAD with a fixed
                    ' length argument; a False result makes the block invalid.
                    If l_FBT.GetAD(l_bEmptySpectrum, a_str, 1168) = False Then

                        CreateBlock(Nothing, 0)
                        Exit Sub
                    End If
                End If
                ' The buffer is sized to exactly the header plus the converted bytes, so
                ' DataLength matches what follows the header.
                ReDim l_bFinalArray(BLOCK_HEADER_LENGTH + l_bEmptySpectrum.Length - 1)
                SetDataToArray(l_bFinalArray, eHeader_BLOCK.BlockIdentification, CShort(a_BlockType))

                SetDataToArray(l_bFinalArray, eHeader_BLOCK.TimeStamp_ms, GetTimeStamp_ms(a_TimeStamp))
                SetDataToArray(l_bFinalArray, eHeader_BLOCK.TimeStamp_Date, GetTimeStamp_days(a_TimeStamp))

                ' CShort throws for lengths above 32767. The exception is caught below and the
                ' block becomes invalid.
                SetDataToArray(l_bFinalArray, eHeader_BLOCK.DataLength, CShort(l_bEmptySpectrum.Length))
                System.Array.Copy(l_bEmptySpectrum, 0, l_bFinalArray, BLOCK_HEADER_LENGTH, l_bEmptySpectrum.Length)

                CreateBlock(l_bFinalArray, 0)
            Else
                CreateBlock(Nothing, 0)
            End If

        Catch ex As Exception
            CreateBlock(Nothing, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a configuration or conversion block from consecutive function arguments starting at
    ''' a_off, laid out as eCfgData or eConversionData describe.
    ''' </summary>
    Public Sub Init(ByVal a_BlockType As eBlockID, _
                    ByVal a_TimeStamp As Date, _
                    ByVal a_args() As IFunctionArgument, _
                    ByVal a_off As Integer)
        Dim l_bFinalArray() As Byte
        Dim l_i As Integer
        Dim l_RC As New CRawConv
        Dim l_numOfPoints As Integer
        Dim ex As Exception
        Try

            If a_BlockType = eBlockID.EmptySpectrumData Then
                ' Only the argument at a_off is used; its text goes through the string overload
                ' above with the same time stamp.
                Init(eBlockID.EmptySpectrumData, a_TimeStamp, a_args(a_off).Value)
            Else
                ' Starts as a bare header. For ids other than configuration and conversion,
                ' DataLength stays zero, so the resulting block carries no data.
                ReDim l_bFinalArray(BLOCK_HEADER_LENGTH - 1)

                SetDataToArray(l_bFinalArray, eHeader_BLOCK.BlockIdentification, CShort(a_BlockType))

                SetDataToArray(l_bFinalArray, eHeader_BLOCK.TimeStamp_ms, GetTimeStamp_ms(a_TimeStamp))
                SetDataToArray(l_bFinalArray, eHeader_BLOCK.TimeStamp_Date, GetTimeStamp_days(a_TimeStamp))

                Select Case a_BlockType
                    Case eBlockID.ConfigurationData
                        ' A constant Integer, so it is written as four bytes; offsets 12 and 13
                        ' receive zeros.
                        SetDataToArray(l_bFinalArray, eHeader_BLOCK.DataLength, CONFIG_BLOCK_LENGTH)

                        ' Grows the buffer to 126 bytes while keeping the header already written.
                        ReDim Preserve l_bFinalArray(BLOCK_HEADER_LENGTH + CONFIG_BLOCK_LENGTH - 1)

                        ' The tag is written as exactly 10 bytes; shorter text is padded with
                        ' spaces and longer text is cut off.
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 0, a_args(a_off + eCfgData.Tag).Value, 10)
                        ' Unit codes are stored as single bytes after conversion; codes with no
                        ' entry in the table become 0.
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 10, ConvertFFPAUnitToHART(Convert.ToUInt16(a_args(a_off + eCfgData.LengthUnit).IntValue)))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 11, ConvertFFPAUnitToHART(Convert.ToUInt16(a_args(a_off + eCfgData.ConversionUnit).IntValue)))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 12, CType(a_args(a_off + eCfgData.DisplayLanguage).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 13, CType(a_args(a_off + eCfgData.DisplayLengthUnit).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 14, CType(a_args(a_off + eCfgData.DisplayVolumeUnit).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 15, CType(a_args(a_off + eCfgData.OutputFct).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 16, CType(a_args(a_off + eCfgData.OutputRange).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 17, CType(a_args(a_off + eCfgData.OutputErrorDelay).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 18, CType(a_args(a_off + eCfgData.MeasuringMode).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 19, CType(a_args(a_off + eCfgData.TankType).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 20, CType(a_args(a_off + eCfgData.AntennaType).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 21, CType(a_args(a_off + eCfgData.PipeEnable).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 22, CType(a_args(a_off + eCfgData.OverfillDetectionEnable).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 23, CType(a_args(a_off + eCfgData.MultipleReflectionEnable).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 24, CType(a_args(a_off + eCfgData.EmptySpectrumEnable).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 25, CType(a_args(a_off + eCfgData.PeakLostAlarm).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 26, CType(a_args(a_off + eCfgData.TemperatureAlarm).IntValue, Byte))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 27, CType(a_args(a_off + eCfgData.OverfillAlarm).IntValue, Byte))
                        ' These slots are two bytes apart, so a write wider than two bytes spills
                        ' into the next slot and is then overwritten by the following line. Keep
                        ' these writes in ascending offset order.
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 28, a_args(a_off + eCfgData.MiniAmplitudeRequired).IntValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 30, a_args(a_off + eCfgData.MaxiAmplitudeRequired).IntValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 32, a_args(a_off + eCfgData.MiniPeakRequired).IntValue)
                        ' Double arguments are narrowed to Single and stored as four bytes each,
                        ' which loses precision.
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 34, a_args(a_off + eCfgData.TankHeight).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 38, a_args(a_off + eCfgData.TimeConstant).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 42, a_args(a_off + eCfgData.CurrentScale_Min).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 46, a_args(a_off + eCfgData.CurrentScale_Max).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 50, a_args(a_off + eCfgData.AntennaExtension).IntValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 52, a_args(a_off + eCfgData.DistancePiece).IntValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 54, a_args(a_off + eCfgData.BlockingDistance).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 58, a_args(a_off + eCfgData.PipeDiameter).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 62, a_args(a_off + eCfgData.PipeHeight).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 66, a_args(a_off + eCfgData.TracingVelocity).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 70, a_args(a_off + eCfgData.EpsilonRProduct).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 74, a_args(a_off + eCfgData.CorrectionOffset).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 78, a_args(a_off + eCfgData.CorrectionFactor).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 82, a_args(a_off + eCfgData.OverfillDetectionThreshold).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 86, a_args(a_off + eCfgData.MiniPlausibleWindow).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 90, a_args(a_off + eCfgData.MiniSweepFrequency).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 94, a_args(a_off + eCfgData.MaxiSweepFrequency).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 98, a_args(a_off + eCfgData.MaxiTankHeight).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 102, a_args(a_off + eCfgData.MiniStillwell).DoubleValue)
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 106, a_args(a_off + eCfgData.MaxiStillwell).DoubleValue)
                    Case eBlockID.ConversionData
                        ' Example: 3 points gives DataLength 4 + 3 × 8 = 28 and a total array of
                        ' 44 bytes.
                        l_numOfPoints = a_args(a_off + eConversionData.Points).IntValue
                        SetDataToArray(l_bFinalArray, eHeader_BLOCK.DataLength, CShort(4 + l_numOfPoints * 8))
                        ReDim Preserve l_bFinalArray(BLOCK_HEADER_LENGTH + 4 + l_numOfPoints * 8 - 1)

                        ' The first four data bytes hold the point count (two bytes) and then the
                        ' level and volume unit bytes.
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 0, l_RC.IntToUInt16(a_args(a_off + eConversionData.Points).IntValue))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 2, ConvertFFPAUnitToHART(Convert.ToUInt16(a_args(a_off + eConversionData.LevelUnit).IntValue)))
                        SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 3, ConvertFFPAUnitToHART(Convert.ToUInt16(a_args(a_off + eConversionData.VolumeUnit).IntValue)))

                        ' Each point takes 8 bytes, a level Single followed by a volume Single.
                        ' Point i therefore lands at data offsets 4 + 8i and 8 + 8i; for example,
                        ' i = 2 uses 20 and 24.
                        For l_i = 0 To l_numOfPoints - 1
                            SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 4 + 8 * l_i, a_args(a_off + eConversionData.LevelValues + l_i).DoubleValue)
                            SetDataToArray(l_bFinalArray, BLOCK_HEADER_LENGTH + 8 + 8 * l_i, a_args(a_off + eConversionData.VolumeValues + l_i).DoubleValue)
                        Next
                End Select

                CreateBlock(l_bFinalArray, 0)
            End If
        Catch ex
            ' For example, an a_args array that is too short for the offsets read above throws
            ' here and leaves the block invalid.
            m_BlockInvalid = True
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the header from m_BlockHeader rather than from the original bytes, then appends the
    ''' data portion. The output parses back through Init(arr, 0) to the same block. Returns False
    ''' and leaves a_arr unchanged when the block is invalid.
    ''' </summary>
    Friend Function GetBlockData(ByRef a_arr() As Byte) As Boolean
        Dim l_bOneVar() As Byte
        If m_BlockInvalid = False Then
            ReDim a_arr(BLOCK_HEADER_LENGTH + m_DataPortion.Length - 1)
            l_bOneVar = BitConverter.GetBytes(m_BlockHeader.BlockIdentification)
            Array.Copy(l_bOneVar, 0, a_arr, eHeader_BLOCK.BlockIdentification, 2)
            l_bOneVar = BitConverter.GetBytes(m_BlockHeader.TimeStamp_ms)
            Array.Copy(l_bOneVar, 0, a_arr, eHeader_BLOCK.TimeStamp_ms, 4)
            l_bOneVar = BitConverter.GetBytes(m_BlockHeader.TimeStamp_days)
            Array.Copy(l_bOneVar, 0, a_arr, eHeader_BLOCK.TimeStamp_Date, 4)
            l_bOneVar = BitConverter.GetBytes(m_BlockHeader.DataLength)
            Array.Copy(l_bOneVar, 0, a_arr, eHeader_BLOCK.DataLength, 2)
            l_bOneVar = BitConverter.GetBytes(m_BlockHeader.Unused)
            Array.Copy(l_bOneVar, 0, a_arr, eHeader_BLOCK.Unused, 4)
            Array.Copy(m_DataPortion, 0, a_arr, BLOCK_HEADER_LENGTH, m_DataPortion.Length)

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Requires a valid configuration block of exactly 110 data bytes. The offsets mirror the
    ''' configuration branch of the arguments Init.
    ''' </summary>
    Friend Function GetBlockData(ByRef a_cfg As CDeviceTrendStructures.SConfiguration) As Boolean
        Dim l_uint8 As Byte
        Dim l_uint16 As UInt16
        If m_BlockInvalid = True Then Return False
        If m_BlockHeader.BlockIdentification <> eBlockID.ConfigurationData Then Return False
        If m_DataPortion.Length <> CONFIG_BLOCK_LENGTH Then Return False

        ' Stops at the first zero byte, but trailing pad spaces written by SetDataToArray are
        ' kept. For example, a tag written as "ABC" reads back as "ABC" followed by seven spaces.
        GetDataFromArr(a_cfg.Tag, m_DataPortion, 0, 10)
        GetDataFromArr(l_uint8, m_DataPortion, 10)
        ' Converts the stored unit byte back with the inverse table; unknown bytes give 0.
        a_cfg.LengthUnit = ConvertHARTUnitToFFPA(l_uint8)
        GetDataFromArr(l_uint8, m_DataPortion, 11)
        a_cfg.ConversionUnit = ConvertHARTUnitToFFPA(l_uint8)
        GetDataFromArr(a_cfg.DisplayLanguage, m_DataPortion, 12)
        GetDataFromArr(a_cfg.DisplayLengthUnit, m_DataPortion, 13)
        GetDataFromArr(a_cfg.DisplayVolumeUnit, m_DataPortion, 14)
        GetDataFromArr(a_cfg.OutputFct, m_DataPortion, 15)
        GetDataFromArr(a_cfg.OutputRange, m_DataPortion, 16)
        GetDataFromArr(a_cfg.OutputErrorDelay, m_DataPortion, 17)
        GetDataFromArr(a_cfg.MeasuringMode, m_DataPortion, 18)
        GetDataFromArr(a_cfg.TankType, m_DataPortion, 19)
        GetDataFromArr(a_cfg.AntennaType, m_DataPortion, 20)
        GetDataFromArr(a_cfg.PipeEnable, m_DataPortion, 21)
        GetDataFromArr(a_cfg.OverfillDetectionEnable, m_DataPortion, 22)
        GetDataFromArr(a_cfg.MultipleReflectionEnable, m_DataPortion, 23)
        GetDataFromArr(a_cfg.EmptySpectrumEnable, m_DataPortion, 24)
        GetDataFromArr(a_cfg.PeakLostAlarm, m_DataPortion, 25)
        GetDataFromArr(a_cfg.TemperatureAlarm, m_DataPortion, 26)
        GetDataFromArr(a_cfg.OverfillAlarm, m_DataPortion, 27)
        ' The amplitude is stored as two bytes, but only the low byte is kept; for example, a
        ' stored 300 becomes 300 Mod 256 = 44.
        GetDataFromArr(l_uint16, m_DataPortion, 28)
        a_cfg.MiniAmplitudeRequired = CByte(l_uint16 Mod 256)
        GetDataFromArr(l_uint16, m_DataPortion, 30)
        a_cfg.MaxiAmplitudeRequired = CByte(l_uint16 Mod 256)
        GetDataFromArr(a_cfg.MiniPeakRequired, m_DataPortion, 32)
        GetDataFromArr(a_cfg.TankHeight, m_DataPortion, 34)
        GetDataFromArr(a_cfg.TimeConstant, m_DataPortion, 38)
        GetDataFromArr(a_cfg.CurrentScale_Min, m_DataPortion, 42)
        GetDataFromArr(a_cfg.CurrentScale_Max, m_DataPortion, 46)
        GetDataFromArr(a_cfg.AntennaExtension, m_DataPortion, 50)
        GetDataFromArr(a_cfg.DistancePiece, m_DataPortion, 52)
        GetDataFromArr(a_cfg.BlockingDistance, m_DataPortion, 54)
        GetDataFromArr(a_cfg.PipeDiameter, m_DataPortion, 58)
        GetDataFromArr(a_cfg.PipeHeight, m_DataPortion, 62)
        GetDataFromArr(a_cfg.TracingVelocity, m_DataPortion, 66)
        GetDataFromArr(a_cfg.EpsilonRProduct, m_DataPortion, 70)
        GetDataFromArr(a_cfg.CorrectionOffset, m_DataPortion, 74)
        GetDataFromArr(a_cfg.CorrectionFactor, m_DataPortion, 78)
        GetDataFromArr(a_cfg.OverfillDetectionThreshold, m_DataPortion, 82)
        GetDataFromArr(a_cfg.MiniPlausibleWindow, m_DataPortion, 86)
        GetDataFromArr(a_cfg.MiniSweepFrequency, m_DataPortion, 90)
        GetDataFromArr(a_cfg.MaxiSweepFrequency, m_DataPortion, 94)
        GetDataFromArr(a_cfg.MaxiTankHeight, m_DataPortion, 98)
        GetDataFromArr(a_cfg.MiniStillwell, m_DataPortion, 102)
        GetDataFromArr(a_cfg.MaxiStillwell, m_DataPortion, 106)

        Return True
    End Function

    ''' <summary>
    ''' Decodes the point count, the units and the level/volume pairs. Zero points succeed with
    ''' Level and Volume left untouched.
    ''' </summary>
    Friend Function GetBlockData(ByRef a_con As CDeviceTrendStructures.SConversion) As Boolean
        Dim l_uint8 As Byte, l_int16 As Short, l_count As Integer
        Dim l_i As Integer

        If m_BlockInvalid = True Then Return False
        If m_BlockHeader.BlockIdentification <> eBlockID.ConversionData Then Return False
        If m_DataPortion.Length < 4 Then Return False

        GetDataFromArr(l_int16, m_DataPortion, 0)
        ' Only the low byte of the stored two-byte count is used as the point count.
        a_con.PointsNum = CByte(l_int16 Mod 256)
        GetDataFromArr(l_uint8, m_DataPortion, 2)
        a_con.LengthUnit = ConvertHARTUnitToFFPA(l_uint8)
        GetDataFromArr(l_uint8, m_DataPortion, 3)
        a_con.VolumeUnit = ConvertHARTUnitToFFPA(l_uint8)
        l_count = Integer.Parse(a_con.PointsNum.ToString)
        If l_count = 0 Then Return True
        ' A count of 1, or a count above 30, is rejected. Otherwise the data length must be
        ' exactly 8n + 4; for example, 5 points need 44 bytes.
        If (l_count <= MAXI_POINT_NUMBER_IN_CONVERSION_TABLE) And (l_count >= 2) Then
            If (l_count * 8 + 4) <> m_DataPortion.Length Then Return False

            ReDim a_con.Level(l_count - 1)
            ReDim a_con.Volume(l_count - 1)
            For l_i = 0 To l_count - 1
                ' Reads the same interleaved layout that the arguments Init writes: level at 4 +
                ' 8i and volume at 8 + 8i.
                GetDataFromArr(a_con.Level(l_i), m_DataPortion, 4 + l_i * 8)
                GetDataFromArr(a_con.Volume(l_i), m_DataPortion, 8 + l_i * 8)
            Next
        Else
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Fills the empty-spectrum structure from the data portion: settings in the first 20 bytes,
    ''' then the raw spectrum bytes.
    ''' </summary>
    Friend Function GetBlockData(ByRef a_es As CDeviceTrendStructures.SEmptySpectrum) As Boolean
        Dim lCount As Integer
        Dim lSizeCount As Integer

        If m_BlockInvalid = True Then Return False
        If m_BlockHeader.BlockIdentification <> eBlockID.EmptySpectrumData Then Return False

        Try
            ' Requires at least 36 bytes even though CreateBlock accepts 20, so the 20-byte block
            ' built from an empty string returns False here.
            If m_DataPortion.Length < 36 Then
                Return False
            End If

            ' Source and TypeOfEmptySpectrum are not stored in the block; they are always reset to
            ' 0.
            a_es.Source = 0
            a_es.TypeOfEmptySpectrum = 0

            GetDataFromArr(a_es.Recording, m_DataPortion, 0)
            GetDataFromArr(a_es.Gain, m_DataPortion, 1)
            GetDataFromArr(a_es.SpectraOptions, m_DataPortion, 2)
            GetDataFromArr(a_es.Range, m_DataPortion, 4)
            GetDataFromArr(a_es.DistanceZero, m_DataPortion, 8)
            GetDataFromArr(a_es.DistanceMax, m_DataPortion, 12)
            GetDataFromArr(a_es.NoOfPoints, m_DataPortion, 16)
            lCount = Integer.Parse(a_es.NoOfPoints.ToString)
            ' A point count of zero is treated as failure, not as an empty spectrum.
            If lCount = 0 Then Return False
            GetDataFromArr(a_es.SizeOfSpectrum, m_DataPortion, 18)
            lSizeCount = Integer.Parse(a_es.SizeOfSpectrum.ToString)
            ' The spectrum size may be at most twice the point count, and the data must hold it
            ' after the 20 setting bytes. For example, 100 points with size 200 needs at least 220
            ' bytes.
            If 2 * lCount < lSizeCount Then
                Return False
            End If
            If m_DataPortion.Length < lSizeCount + 20 Then
                Return False
            End If
            ' The spectrum bytes are copied from data offset 20 onward.
            ReDim a_es.EmptySpectrumData(lSizeCount - 1)
            Array.Copy(m_DataPortion, 20, a_es.EmptySpectrumData, 0, a_es.EmptySpectrumData.Length)
            ' TotalSize is the spectrum size plus 24, kept to its low 16 bits; for example, 200
            ' gives 224.
            a_es.TotalSize = BitConverter.ToUInt16(BitConverter.GetBytes(lSizeCount + 24), 0)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Decodes a 139-byte region of an analysis block that starts at data offset 6, so the data
    ''' portion must be at least 145 bytes long. The spacing of the offsets below fixes the width of
    ''' each field.
    ''' </summary>
    Friend Function GetBlockData(ByRef a_nd As CDeviceTrendStructures.SNumericalData) As Boolean
        Dim l_bData(SIZE_OF_NUMERIC_AND_ANALOG_DATA) As Byte
        If m_BlockInvalid = True Then Return False
        If m_DataPortion.Length < (6 + l_bData.Length) Then Return False
        If m_BlockHeader.BlockIdentification <> eBlockID.AnalisisData Then Return False

        ' Copies the region to its own buffer so that the offsets below count from 0 rather than
        ' from 6.
        Array.Copy(m_DataPortion, 6, l_bData, 0, l_bData.Length)
        GetDataFromArr(a_nd.valLevel, l_bData, 0)
        GetDataFromArr(a_nd.valDistance, l_bData, 4)
        GetDataFromArr(a_nd.valReflection, l_bData, 8)
        GetDataFromArr(a_nd.valVolume, l_bData, 12)
        GetDataFromArr(a_nd.valUllage, l_bData, 16)
        GetDataFromArr(a_nd.valCurrent, l_bData, 20)
        GetDataFromArr(a_nd.valPercentage, l_bData, 24)
        GetDataFromArr(a_nd.HardwareStatus, l_bData, 28)
        GetDataFromArr(a_nd.VoltageStatus, l_bData, 29)
        GetDataFromArr(a_nd.PeakErrorStatus, l_bData, 30)
        GetDataFromArr(a_nd.MeasureStatus, l_bData, 31)
        GetDataFromArr(a_nd.AdditionalWarningStatus, l_bData, 32)
        GetDataFromArr(a_nd.InfoStatus, l_bData, 33)
        GetDataFromArr(a_nd.TimeStamp, l_bData, 34)
        GetDataFromArr(a_nd.MeasurementAvailableFlag, l_bData, 38)
        GetDataFromArr(a_nd.ConfigurationLockedFlag, l_bData, 39)
        GetDataFromArr(a_nd.OperationRequestStatus, l_bData, 40)

        GetDataFromArr(a_nd.valDistanceRaw, l_bData, 42)
        GetDataFromArr(a_nd.valReflectionRaw, l_bData, 46)
        GetDataFromArr(a_nd.usSensorStatus, l_bData, 50)
        GetDataFromArr(a_nd.usActualGain, l_bData, 52)
        GetDataFromArr(a_nd.usThresholdUp, l_bData, 54)
        GetDataFromArr(a_nd.usThresholdBottom, l_bData, 56)
        GetDataFromArr(a_nd.usThresholdTBF, l_bData, 58)
        GetDataFromArr(a_nd.usMaxiPeakAmplitude, l_bData, 60)
        GetDataFromArr(a_nd.usMaxiPeakIndex, l_bData, 62)
        GetDataFromArr(a_nd.usCorrectedPeakAmplitude, l_bData, 64)
        GetDataFromArr(a_nd.usCorrectedPeakIndex, l_bData, 66)
        GetDataFromArr(a_nd.usTbfMaxiPeakAmplitude, l_bData, 68)
        GetDataFromArr(a_nd.usTbfMaxiPeakIndex, l_bData, 70)
        GetDataFromArr(a_nd.usTbfCorrectedPeakAmplitude, l_bData, 72)
        GetDataFromArr(a_nd.usTbfCorrectedPeakIndex, l_bData, 74)
        GetDataFromArr(a_nd.usTbfComputedPeakAmplitude, l_bData, 76)
        GetDataFromArr(a_nd.usTbfComputedPeakIndex, l_bData, 78)
        GetDataFromArr(a_nd.usPeak_1_Amplitude, l_bData, 80)
        GetDataFromArr(a_nd.usPeak_1_Index, l_bData, 82)
        GetDataFromArr(a_nd.usPeak_2_Amplitude, l_bData, 84)
        GetDataFromArr(a_nd.usPeak_2_Index, l_bData, 86)
        GetDataFromArr(a_nd.usPeak_3_Amplitude, l_bData, 88)
        GetDataFromArr(a_nd.usPeak_3_Index, l_bData, 90)
        GetDataFromArr(a_nd.usPeak_4_Amplitude, l_bData, 92)
        GetDataFromArr(a_nd.usPeak_4_Index, l_bData, 94)
        GetDataFromArr(a_nd.usPeak_5_Amplitude, l_bData, 96)
        GetDataFromArr(a_nd.usPeak_5_Index, l_bData, 98)
        GetDataFromArr(a_nd.usPeak_6_Amplitude, l_bData, 100)
        GetDataFromArr(a_nd.usPeak_6_Index, l_bData, 102)
        GetDataFromArr(a_nd.usSearchWindowStartIndex, l_bData, 104)
        GetDataFromArr(a_nd.usSearchWindowEndIndex, l_bData, 106)
        GetDataFromArr(a_nd.usPlausibleWindowStartIndex, l_bData, 108)
        GetDataFromArr(a_nd.usPlausibleWindowEndIndex, l_bData, 110)
        GetDataFromArr(a_nd.usTankBottomAreaStartIndex, l_bData, 112)
        GetDataFromArr(a_nd.usTankBottomAreaEndIndex, l_bData, 114)
        GetDataFromArr(a_nd.usTBFPlausWinStartIndex, l_bData, 116)
        GetDataFromArr(a_nd.usTBFPlausWinEndIndex, l_bData, 118)
        GetDataFromArr(a_nd.usGoodSpectraPercent, l_bData, 120)
        GetDataFromArr(a_nd.usTBFGoodSpectraPercent, l_bData, 122)
        GetDataFromArr(a_nd.fSNR, l_bData, 124)
        GetDataFromArr(a_nd.fSpectraLinesScale, l_bData, 128)
        GetDataFromArr(a_nd.TimeStampLastSuccessfulMeasure, l_bData, 132)
        GetDataFromArr(a_nd.OperationRequestStatus, l_bData, 136)

        Return True
    End Function

    ''' <summary>
    ''' The two-byte value at data offset 4 gives where the spectrum starts inside the data portion;
    ''' 65535 means no spectrum is present.
    ''' </summary>
    Friend Function GetBlockData(ByRef a_ad As CDeviceTrendStructures.SAnalogSignal) As Boolean
        Dim l_int As Integer

        Try

            If m_BlockInvalid = True Then Return False
            If m_BlockHeader.BlockIdentification <> eBlockID.AnalisisData Then Return False

            l_int = Integer.Parse(BitConverter.ToUInt16(m_DataPortion, 4).ToString)
            If l_int = 65535 Then Return False

            ' These defaults are assigned before the length check, so they are set even when the
            ' method then returns False.
            a_ad.nDftVal = 512
            a_ad.spcOot = 1

            ' Example: a start offset of 200 needs at least 1224 data bytes.
            If m_DataPortion.Length < SIZE_SPECTRUM + l_int Then Return False
            ' The array gets 1025 elements, but only 1024 are copied, so the last element keeps
            ' its default value.
            ReDim a_ad.sigField(SIZE_SPECTRUM)
            Array.Copy(m_DataPortion, l_int, a_ad.sigField, 0, a_ad.sigField.Length - 1)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Text runs up to the first zero byte or the end of the data; an empty data portion gives "".
    ''' </summary>
    Friend Function GetBlockData(ByRef a_comment As T_COMMENT_DATA) As Boolean
        If m_BlockInvalid = True Then Return False
        If m_BlockHeader.BlockIdentification <> eBlockID.CommentData Then Return False

        If m_DataPortion.Length > 0 Then
            GetDataFromArr(a_comment.TextString, m_DataPortion, 0, m_DataPortion.Length)
        Else
            a_comment.TextString = ""
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same decoding as the comment overload, but for link blocks, filling FileName.
    ''' </summary>
    Friend Function GetBlockData(ByRef a_lnk As T_LINK_DATA) As Boolean
        If m_BlockInvalid = True Then Return False
        If m_BlockHeader.BlockIdentification <> eBlockID.LinkData Then Return False

        If m_DataPortion.Length > 0 Then
            GetDataFromArr(a_lnk.FileName, m_DataPortion, 0, m_DataPortion.Length)
        Else
            a_lnk.FileName = ""
        End If

        Return True
    End Function

    ''' <summary>
    ''' Parses a header at a_Off, applies the size rules for the block's id and copies the data
    ''' portion. Every failed rule, and any exception, sets m_BlockInvalid. A failed call leaves
    ''' m_BlockHeader and m_DataPortion holding whatever was there before.
    ''' </summary>
    Private Sub CreateBlock(ByVal a_arr() As Byte, ByVal a_Off As Integer)
        Try
            Dim l_nPointsNum As Short

            ' Cleared first so that re-initialising a block that was invalid can succeed.
            m_BlockInvalid = False

            If a_arr Is Nothing Then
                m_BlockInvalid = True
                Exit Sub
            End If

            ' Header fields are read at offsets 0 to 15 from a_Off.
            If (a_Off + BLOCK_HEADER_LENGTH) <= a_arr.Length Then
                m_BlockHeader.BlockIdentification = BitConverter.ToInt16(a_arr, a_Off + eHeader_BLOCK.BlockIdentification)
                m_BlockHeader.TimeStamp_ms = BitConverter.ToInt32(a_arr, a_Off + eHeader_BLOCK.TimeStamp_ms)
                m_BlockHeader.TimeStamp_days = BitConverter.ToInt32(a_arr, a_Off + eHeader_BLOCK.TimeStamp_Date)
                m_BlockHeader.DataLength = BitConverter.ToInt16(a_arr, a_Off + eHeader_BLOCK.DataLength)
                m_BlockHeader.Unused = BitConverter.ToInt32(a_arr, a_Off + eHeader_BLOCK.Unused)
            Else
                m_BlockInvalid = True
                Exit Sub
            End If

            ' The whole data portion announced by the header must lie inside the array.
            If (a_Off + BLOCK_HEADER_LENGTH + m_BlockHeader.DataLength) > a_arr.Length Then
                m_BlockInvalid = True
                Exit Sub
            End If

            Select Case m_BlockHeader.BlockIdentification
                Case eBlockID.LinkData
                    'nothing to check here
                Case eBlockID.ConfigurationData
                    If m_BlockHeader.DataLength <> CONFIG_BLOCK_LENGTH Then
                        m_BlockInvalid = True
                        Exit Sub
                    End If
                Case eBlockID.ConversionData
                    If m_BlockHeader.DataLength < 4 Then
                        m_BlockInvalid = True
                        Exit Sub
                    End If

                    ' The first two data bytes hold the point count. It must be 0 to 30, and the
                    ' length must match exactly; for example, 3 points need 28 bytes.
                    l_nPointsNum = BitConverter.ToInt16(a_arr, a_Off + BLOCK_HEADER_LENGTH)
                    If (l_nPointsNum > MAXI_POINT_NUMBER_IN_CONVERSION_TABLE) Or (l_nPointsNum < 0) Then
                        m_BlockInvalid = True
                        Exit Sub
                    End If
                    If m_BlockHeader.DataLength <> ((l_nPointsNum * 8) + 4) Then
                        m_BlockInvalid = True
                        Exit Sub
                    End If
                Case eBlockID.EmptySpectrumData
                    If m_BlockHeader.DataLength < 20 Then
                        m_BlockInvalid = True
                        Exit Sub
                    End If
                Case eBlockID.AnalisisData
                    ' For analysis blocks, the first two data bytes must be at least the data
                    ' length, or the block is rejected.
                    l_nPointsNum = BitConverter.ToInt16(a_arr, a_Off + BLOCK_HEADER_LENGTH)
                    If l_nPointsNum < m_BlockHeader.DataLength Then
                        m_BlockInvalid = True
                        Exit Sub
                    End If
                Case eBlockID.CommentData
                    'nothing to do here
                Case Else
                    ' An unknown id still falls through to the copy below, but the block stays
                    ' flagged invalid.
                    m_BlockInvalid = True
            End Select

            ' A data length of 0 gives an empty array, which comment and link blocks accept.
            ReDim m_DataPortion(m_BlockHeader.DataLength - 1)
            Array.Copy(a_arr, a_Off + BLOCK_HEADER_LENGTH, m_DataPortion, 0, m_BlockHeader.DataLength)

        Catch ex As Exception
            m_BlockInvalid = True
        End Try
    End Sub

    ''' <summary>
    ''' Builds the string one byte at a time with Chr, stopping at the first zero byte or after
    ''' a_len bytes.
    ''' </summary>
    Friend Sub GetDataFromArr(ByRef a_str As String, ByVal a_Arr() As Byte, ByVal a_Offset As Integer, ByVal a_len As Integer)
        Dim l_i As Integer

        a_str = ""

        Try
            For l_i = 0 To a_len - 1
                If a_Arr(a_Offset + l_i) <> 0 Then
                    a_str &= Chr(a_Arr(a_Offset + l_i))
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' These numeric readers use BitConverter in the machine's byte order and do not catch errors;
    ''' an offset too close to the end throws to the caller.
    ''' </summary>
    Friend Sub GetDataFromArr(ByRef a_sng As Single, ByVal a_Arr() As Byte, ByVal a_Offset As Integer)
        a_sng = BitConverter.ToSingle(a_Arr, a_Offset)
    End Sub

    Friend Sub GetDataFromArr(ByRef a_int As Integer, ByVal a_Arr() As Byte, ByVal a_Offset As Integer)
        a_int = BitConverter.ToInt32(a_Arr, a_Offset)
    End Sub

    Friend Sub GetDataFromArr(ByRef a_uint32 As UInt32, ByVal a_Arr() As Byte, ByVal a_Offset As Integer)
        a_uint32 = BitConverter.ToUInt32(a_Arr, a_Offset)
    End Sub

    Friend Sub GetDataFromArr(ByRef a_int16 As Short, ByVal a_Arr() As Byte, ByVal a_Offset As Integer)
        a_int16 = BitConverter.ToInt16(a_Arr, a_Offset)
    End Sub

    Friend Sub GetDataFromArr(ByRef a_uint16 As UInt16, ByVal a_Arr() As Byte, ByVal a_Offset As Integer)
        a_uint16 = BitConverter.ToUInt16(a_Arr, a_Offset)
    End Sub

    Friend Sub GetDataFromArr(ByRef a_byte As Byte, ByVal a_Arr() As Byte, ByVal a_Offset As Integer)
        a_byte = a_Arr(a_Offset)
    End Sub

    ''' <summary>
    ''' The writers swallow exceptions, so an out-of-range offset writes nothing and the target
    ''' keeps its previous bytes.
    ''' </summary>
    Friend Sub SetDataToArray(ByRef a_Out() As Byte, ByVal a_Offset As Integer, ByVal a_Byte As Byte)
        Try
            a_Out(a_Offset) = a_Byte
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub SetDataToArray(ByRef a_Out() As Byte, ByVal a_Offset As Integer, ByVal a_UInt16 As UInt16)
        Try
            Dim l_bData() As Byte
            l_bData = BitConverter.GetBytes(a_UInt16)
            ' Array.Copy checks the bounds before copying, so a field that does not fit is skipped
            ' entirely rather than written in part.
            Array.Copy(l_bData, 0, a_Out, a_Offset, l_bData.Length)
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub SetDataToArray(ByRef a_Out() As Byte, ByVal a_Offset As Integer, ByVal a_Int32 As Integer)
        Try
            Dim l_bData() As Byte
            l_bData = BitConverter.GetBytes(a_Int32)
            Array.Copy(l_bData, 0, a_Out, a_Offset, l_bData.Length)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Writes exactly a_Len bytes: the string is cut to a_Len characters and padded with spaces.
    ''' For example, "ABC" with a_Len 10 gives three letters and seven spaces.
    ''' </summary>
    Friend Sub SetDataToArray(ByRef a_Out() As Byte, ByVal a_Offset As Integer, ByVal a_str As String, ByVal a_Len As Integer)
        Dim l_i As Integer
        Dim l_Count As Integer
        Dim l_bOut() As Byte

        l_Count = a_str.Length

        Try

            ReDim l_bOut(a_Len - 1)
            If l_Count > a_Len Then l_Count = a_Len
            For l_i = 0 To l_Count - 1
                ' CByte throws for a character code above 255; the catch then skips the whole
                ' copy, so nothing of the field is written.
                l_bOut(l_i) = CByte(AscW(a_str.Chars(l_i)))
            Next

            For l_i = l_Count To a_Len - 1
                l_bOut(l_i) = Asc(" ")
            Next

            Array.Copy(l_bOut, 0, a_Out, a_Offset, l_bOut.Length)
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub SetDataToArray(ByRef a_Out() As Byte, ByVal a_Offset As Integer, ByVal a_sng As Single)
        Try
            Dim l_bData() As Byte
            l_bData = BitConverter.GetBytes(a_sng)
            Array.Copy(l_bData, 0, a_Out, a_Offset, l_bData.Length)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Narrows to Single, so every Double field takes four bytes in the block.
    ''' </summary>
    Friend Sub SetDataToArray(ByRef a_Out() As Byte, ByVal a_Offset As Integer, ByVal a_dbl As Double)
        SetDataToArray(a_Out, a_Offset, CSng(a_dbl))
    End Sub

    ''' <summary>
    ''' Counts the stored days from 0001-01-01 as day 1, then adds the stored milliseconds. The
    ''' result comes from the header fields in m_BlockHeader.
    ''' </summary>
    Private Function GetTimeStamp_Date(ByVal days As Integer, ByVal ms As Integer) As Date
        GetTimeStamp_Date = CDate("01.01.0001").AddDays(m_BlockHeader.TimeStamp_days - 1)
        GetTimeStamp_Date = GetTimeStamp_Date.AddMilliseconds(m_BlockHeader.TimeStamp_ms)
    End Function

    ''' <summary>
    ''' Milliseconds since midnight; for example, 12:00 gives 43,200,000.
    ''' </summary>
    Private Function GetTimeStamp_ms(ByVal dt As Date) As Integer
        Return CInt(dt.TimeOfDay.TotalMilliseconds)
    End Function

    ''' <summary>
    ''' Day number where 0001-01-01 is day 1, so 0001-01-02 gives 2. GetTimeStamp_Date reverses this
    ''' by subtracting 1.
    ''' </summary>
    Private Function GetTimeStamp_days(ByVal dt As Date) As Integer
        Return dt.Subtract(CDate("01.01.0001")).Days + 1
    End Function

    ''' <summary>
    ''' Maps a unit code to the byte stored in blocks. ConvertHARTUnitToFFPA is its exact inverse
    ''' for the 17 listed pairs, so a listed unit survives a write followed by a read. Any new pair
    ''' must be added to both tables.
    ''' </summary>
    Private Function ConvertFFPAUnitToHART(ByVal aFFPAUnitCode As UInt16) As Byte
        Dim retVal As Byte = 0

        Select Case aFFPAUnitCode
            Case 1048
                retVal = 40
            Case 1038
                retVal = 41
            Case 1049
                retVal = 42
            Case 1034
                retVal = 43
            Case 1051
                retVal = 46
            Case 1043
                retVal = 112
            Case 1018
                retVal = 44
            Case 1010
                retVal = 45
            Case 1019
                retVal = 47
            Case 1012
                retVal = 48
            Case 1013
                retVal = 49
            Case 1349
                retVal = 19
            Case 1358
                retVal = 130
            Case 1088
                retVal = 61
            Case 1092
                retVal = 62
            Case 1096
                retVal = 65
            Case 1095
                ' Short ton is HART 64, long ton 65. Codes not listed become 0.
                retVal = 64
        End Select

        Return retVal
    End Function

    ''' <summary>
    ''' Inverse of ConvertFFPAUnitToHART; any byte not listed here returns 0.
    ''' </summary>
    Private Function ConvertHARTUnitToFFPA(ByVal aHARTUnitCode As Byte) As UInt16
        Dim retVal As Integer = 0

        Select Case aHARTUnitCode
            Case 40
                retVal = 1048
            Case 41
                retVal = 1038
            Case 42
                retVal = 1049
            Case 43
                retVal = 1034
            Case 46
                retVal = 1051
            Case 112
                retVal = 1043
            Case 44
                retVal = 1018
            Case 45
                retVal = 1010
            Case 47
                retVal = 1019
            Case 48
                retVal = 1012
            Case 49
                retVal = 1013
            Case 19
                retVal = 1349
            Case 130
                retVal = 1358
            Case 61
                retVal = 1088
            Case 62
                retVal = 1092
            Case 64
                retVal = 1095
            Case 65
                retVal = 1096
        End Select

        Return CType(retVal, UInt16)
    End Function

    Private Function ReadConfigurationData(ByVal a_args() As IFunctionArgument, ByVal a_Off As Integer) As Boolean

    End Function

    Private Function WriteConfigurationData(ByVal a_args() As IFunctionArgument, ByVal a_Off As Integer) As Boolean

    End Function

    Private Function WriteConversionData(ByVal a_args() As IFunctionArgument, ByVal a_Off As Integer) As Boolean

    End Function
End Class
