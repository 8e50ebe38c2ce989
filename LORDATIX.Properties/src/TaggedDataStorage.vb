' Turns property objects into binary records and back, in two layouts. The serial layout, produced
' by Write, puts the ASCII marker "DATS" before each property. It then writes a header with the
' ID, type code, UTF-8 name and unit slot, followed by length-prefixed data. ReadSerialBlock and
' ReadSerialData read this layout back, but the caller must consume the marker first. The parallel
' layout, from the short WriteHeader and WriteData forms, mostly omits the data length prefixes
' and is read by ReadParallelData. Each reader clears a property's Ready flag while filling it and
' sets it again afterwards, and CheckLength guards every variable-length read.
Imports System.IO
Imports System.Text
Imports LORDATIX.Common
Imports LORDATIX.Units

Partial Public Interface INumericProperty
  Sub SetUnitSystem(abMetric As Boolean)
  ''' <summary>
  ''' WriteHeader uses HasUnits and Unit.ID from this to fill the header's unit slot. ReadSerialData
  ''' later hands that slot to SetUnit for Double and Single types.
  ''' </summary>
  ReadOnly Property NumericInfo As NumericInfo
End Interface

''' <summary>
''' Members 1 through 13 have the same numbers as the eTDSDataType codes, which lets
''' TranslateDataTypeToTDS convert them with a plain cast. No TDS code shares a number with members
''' 15 and above.
''' </summary>
Public Enum eDataType
  Undefined = 0
  DTByte = 1
  DTByteArray = 2
  DTInt32 = 3
  DTInt32Array = 4
  DTSingle = 5
  DTSingleArray = 6
  DTDouble = 7
  DTDoubleArray = 8
  DTString = 9
  DTStringArray = 10
  DTDateTime = 11
  DTDateTimeArray = 12
  DTBoolean = 13
  ''' <summary>
  ''' Each inherited kind shares its base kind's reader and writer branches and is stored under the
  ''' base kind's TDS code.
  ''' </summary>
  DTInheritedInt32 = 15
  DTInheritedByte = 16
  DTColor = 17
  DTInheritedInt32Array = 18
  DTInheritedByteArray = 19
  DTColorArray = 20
  DTInt16 = 21
  DTInt16Array = 22
  DTInt64 = 23
  DTInt64Array = 24
  ' Other names the Norrilia.Common files give the same types (Text/Float/Array: string, single,
  ' string array; the TG, edt and tdg prefixes name the same kinds).
  [Byte] = DTByte : ByteArray = DTByteArray : [Int32] = DTInt32 : Int32Array = DTInt32Array
  [Single] = DTSingle : SingleArray = DTSingleArray : [Double] = DTDouble : DoubleArray = DTDoubleArray
  [String] = DTString : StringArray = DTStringArray : DateTime = DTDateTime : DateTimeArray = DTDateTimeArray
  [Boolean] = DTBoolean : Color = DTColor : Text = DTString : Float = DTSingle : Array = DTStringArray
  TGString = DTString : TGBoolean = DTBoolean : TGSingle = DTSingle : TGDoubleArray = DTDoubleArray
  edtBoolean = DTBoolean : edtDateTime = DTDateTime : edtString = DTString
  tdgBoolean = DTBoolean : tdgDateTime = DTDateTime : tdgDateTimeArray = DTDateTimeArray : tdgDouble = DTDouble
  tdgDoubleArray = DTDoubleArray : tdgInt32 = DTInt32 : tdgInt32Array = DTInt32Array : tdgSingle = DTSingle
  tdgSingleArray = DTSingleArray
End Enum

'=================================================================================================
''' <summary>Contains routines to write/read list of properties to/from a binary stream.</summary>
Public NotInheritable Class TaggedDataStorage
  ''' <summary>
  ''' Booleans are stored as 1 or 2. Both readers leave the value unchanged for any other byte,
  ''' including 0.
  ''' </summary>
  Private Const ciTrue As Byte = 1
  Private Const ciFalse As Byte = 2
  Private Sub New()
  End Sub
  ''' <summary>
  ''' ASCII is used only for tab-joined string arrays. Names and single strings use UTF-8.
  ''' </summary>
  Private Shared ReadOnly moASCIIEncoder As New ASCIIEncoding()
  Private Shared ReadOnly moUTF8Encoder As New UTF8Encoding()

  Public Enum eTDSDataType
    'Do not change the values of this enumerated list, and any insertions should go at the end of the list. The file
    'format is depended upon the values of this enumerated list.
    TDSUndefined = 0
    TDSByte = 1
    TDSByteArray = 2
    TDSInt32 = 3
    TDSInt32Array = 4
    TDSSingle = 5
    TDSSingleArray = 6
    TDSDouble = 7
    TDSDoubleArray = 8
    TDSString = 9
    TDSStringArray = 10
    TDSDateTime = 11
    TDSDateTimeArray = 12
    TDSBoolean = 13
    TDSBooleanArray = 14
  End Enum

  '---------------------------------------------------------------------------------------------------------------------------
  ''' <summary>Verifies that a length read from the stream is not negative and does not exceed the remaining data.</summary>
  ''' <param name="aoReader">Binary reader.</param>
  ''' <param name="aiLength">Length read from the stream.</param>
  Private Shared Sub CheckLength(aoReader As System.IO.BinaryReader, aiLength As Integer)
    ' A negative length cannot come from any writer here, so it is treated as corrupt data and not
    ' as a short stream.
    If aiLength < 0 Then Throw New InvalidDataException("Invalid data length.")

    Dim loStream As Stream = aoReader.BaseStream
    ' The remaining-data check applies only to seekable streams; a non-seekable stream gets only
    ' the sign check. For example, with Length 100, Position 90 and aiLength 20, 20 > 10 throws.
    If loStream.CanSeek AndAlso aiLength > loStream.Length - loStream.Position Then
      Throw New EndOfStreamException()
    End If
  End Sub

  '---------------------------------------------------------------------------------------------------------------------------
  ''' <summary>Reads a block of parallel data from the supplied stream into the supplied property.</summary>
  ''' <param name="aoReader">Binary reader.</param>
  ''' <param name="aoProperty">Property to have its internal value set.</param>
  Public Shared Sub ReadParallelData(aoReader As System.IO.BinaryReader, aoProperty As PropertyBase)
    Dim lByte As Byte
    Dim liLength As Integer

    ' No Try/Finally is used, so an exception while reading leaves Ready False.
    aoProperty.Ready = False

    ' Each type is read with no length prefix except String. Any other DataType falls through
    ' without consuming bytes.
    Select Case aoProperty.DataType
      Case eDataType.DTBoolean
        Dim loTGBoolean As TGBoolean = DirectCast(aoProperty, TGBoolean)

        lByte = aoReader.ReadByte
        ' Matches the single byte that WriteData writes from ciTrue or ciFalse.
        If lByte = ciTrue Then
          loTGBoolean.SetValue(True)
        ElseIf lByte = ciFalse Then
          loTGBoolean.SetValue(False)
        End If

      Case eDataType.DTDateTime
        Dim loTGDateTime As TGDateTime = DirectCast(aoProperty, TGDateTime)

        ' The stored value is the tick count written by WriteData. The rebuilt DateTime has
        ' Unspecified kind, and an out-of-range tick count throws.
        loTGDateTime.SetValue(New DateTime(aoReader.ReadInt64))

      Case eDataType.DTDouble
        Dim loTGDouble As TGDouble = DirectCast(aoProperty, TGDouble)

        loTGDouble.SetValue(aoReader.ReadDouble)

      Case eDataType.DTInt32
        Dim loTGInt32 As TGInt32 = DirectCast(aoProperty, TGInt32)

        loTGInt32.SetValue(aoReader.ReadInt32)

      Case eDataType.DTSingle
        Dim loTGSingle As TGSingle = DirectCast(aoProperty, TGSingle)

        loTGSingle.SetValue(aoReader.ReadSingle)

      Case eDataType.DTString
        Dim loTGString As TGString = DirectCast(aoProperty, TGString)
        Dim laData() As Byte

        ' WriteData's String branch writes this Int32 length even in parallel mode, so the two
        ' stay aligned.
        liLength = aoReader.ReadInt32
        CheckLength(aoReader, liLength)
        ' A zero length keeps whatever value the property already held; it is not cleared to
        ' empty.
        If liLength <> 0 Then
          laData = aoReader.ReadBytes(liLength)
          loTGString.SetValue(moUTF8Encoder.GetString(laData))
        End If
    End Select

    aoProperty.Ready = True
  End Sub

  '----------------------------------------------------------------------------------------------------------------------------------
  ''' <summary>Reads an individual property from the supplied stream.</summary>
  ''' <param name="aoProperties">Properties.</param>
  ''' <param name="aoReader">Stream to read from.</param>
  Public Shared Sub ReadSerialBlock(ByVal aoProperties As PropertyCollection, ByVal aoReader As System.IO.BinaryReader)
    Dim lsName As String = ""

    ' The first three fields mirror the first three fields WriteHeader writes. Reading starts at
    ' the ID, so the caller must already have read past the "DATS" marker.
    Dim liPropID As Integer = aoReader.ReadInt32
    Dim liPropType As eTDSDataType = DirectCast(aoReader.ReadInt32, eTDSDataType)
    Dim liLength As Integer = aoReader.ReadInt32
    CheckLength(aoReader, liLength)

    If liLength <> 0 Then
      Dim laDataBytes() As Byte = aoReader.ReadBytes(liLength)

      lsName = moUTF8Encoder.GetString(laDataBytes, 0, liLength)
    End If

    ' An existing property keeps its own data type, and the stored type code is used only to
    ' create a missing one. Only these ten codes create a property; Boolean, DateTime and
    ' DateTimeArray records add nothing here.
    If Not aoProperties.Contains(liPropID) Then
      'Create the new property (have to first determine its data type).
      Select Case liPropType
        Case eTDSDataType.TDSByte
          aoProperties.Add(liPropID, lsName, eDataType.DTByte)

        Case eTDSDataType.TDSDouble
          aoProperties.Add(liPropID, lsName, eDataType.DTDouble)

        Case eTDSDataType.TDSInt32
          aoProperties.Add(liPropID, lsName, eDataType.DTInt32)

        Case eTDSDataType.TDSSingle
          aoProperties.Add(liPropID, lsName, eDataType.DTSingle)

        Case eTDSDataType.TDSString
          aoProperties.Add(liPropID, lsName, eDataType.DTString)

        Case eTDSDataType.TDSByteArray
          aoProperties.Add(liPropID, lsName, eDataType.DTByteArray)

        Case eTDSDataType.TDSDoubleArray
          aoProperties.Add(liPropID, lsName, eDataType.DTDoubleArray)

        Case eTDSDataType.TDSInt32Array
          aoProperties.Add(liPropID, lsName, eDataType.DTInt32Array)

        Case eTDSDataType.TDSSingleArray
          aoProperties.Add(liPropID, lsName, eDataType.DTSingleArray)

        Case eTDSDataType.TDSStringArray
          aoProperties.Add(liPropID, lsName, eDataType.DTStringArray)
      End Select
    End If

    Dim loProp As PropertyBase = aoProperties(liPropID)

    ' Handles a record stored as a byte array whose target already exists as an Int32 array. The
    ' bytes are read into a temporary array and widened. For example, stored bytes {1, 2, 255}
    ' become Int32 values {1, 2, 255}.
    If liPropType = eTDSDataType.TDSByteArray AndAlso loProp.DataType = eDataType.DTInt32Array Then
      Using loData As New TGByteArray()

        ReadSerialData(aoReader, loData)

        ' An empty stored array leaves the target Int32 array unchanged.
        If loData.Length > 0 Then
          Dim laVals() As Byte = loData.GetValues()
          ' VB declares arrays by upper bound, so this allocates UpperBound + 1 elements.
          Dim laintVals(loData.UpperBound) As Int32

          For lj As Integer = 0 To laVals.Length - 1
            laintVals(lj) = laVals(lj)
          Next

          DirectCast(aoProperties(liPropID), TGInt32Array).SetValues(laintVals)
        End If
      End Using

    Else
      'Read data for this property.
      ReadSerialData(aoReader, loProp)
    End If

  End Sub

  '----------------------------------------------------------------------------------------------------------------------------------
  ''' <summary>Reads an individual serial property from the supplied stream. Serial data contains an meta information
  '''   that preceeds the actual property data.</summary>
  ''' <param name="aoReader">Stream to read from.</param>
  ''' <param name="aoProperty">Property receiving the data.</param>
  Private Shared Sub ReadSerialData(ByVal aoReader As System.IO.BinaryReader, ByVal aoProperty As PropertyBase)
    Dim lByte As Byte
    Dim laData() As Byte
    Dim laStringData() As String
    Dim liLength As Int32

    ' Serial data starts with the Int32 unit slot from WriteHeader, then an Int32 byte length,
    ' then the payload.
    aoProperty.Ready = False

    Select Case aoProperty.DataType
      Case eDataType.DTByte, eDataType.DTInheritedByte
        Dim loTGByte As TGByte = DirectCast(aoProperty, TGByte)

        ' The discarded Int32 is the header's unit slot, which WriteHeader sets to 0 unless the
        ' property reports units.
        aoReader.ReadInt32() 'Read and discard the property inheritance length.

        liLength = aoReader.ReadInt32

        ' WriteData's serial byte branch writes the Int32 1 before the byte. Any other length
        ' leaves the value unset.
        If liLength = 1 Then loTGByte.SetValue(aoReader.ReadByte)


      Case eDataType.DTByteArray, eDataType.DTInheritedByteArray
        Dim loTGByteArray As TGByteArray = DirectCast(aoProperty, TGByteArray)

        aoReader.ReadInt32() 'Read and discard the property inheritance length.

        liLength = aoReader.ReadInt32
        CheckLength(aoReader, liLength)

        ' CopyFrom reads liLength bytes straight from the underlying stream, not through the
        ' reader.
        loTGByteArray.CopyFrom(aoReader.BaseStream, liLength)

      Case eDataType.DTBoolean
        Dim loTGBoolean As TGBoolean = DirectCast(aoProperty, TGBoolean)

        aoReader.ReadInt32() 'Read and discard the property inheritance length.

        liLength = aoReader.ReadInt32

        If liLength = 1 Then
          lByte = aoReader.ReadByte
          If lByte = ciTrue Then
            loTGBoolean.SetValue(True)
          ElseIf lByte = ciFalse Then
            loTGBoolean.SetValue(False)
          End If
        End If

      Case eDataType.DTDateTime
        Dim loTGDateTime As TGDateTime = DirectCast(aoProperty, TGDateTime)

        aoReader.ReadInt32() 'Read and discard the property inheritance length.
        ' DateTime always reads 8 bytes of ticks, whatever the stored length says.
        aoReader.ReadInt32() 'Read and discard the property data length.

        loTGDateTime.SetValue(New DateTime(aoReader.ReadInt64))

      Case eDataType.DTDateTimeArray
        Dim loTGDateTimeArray As TGDateTimeArray = DirectCast(aoProperty, TGDateTimeArray)

        aoReader.ReadInt32() 'Read and discard the property inheritance length.

        liLength = aoReader.ReadInt32
        CheckLength(aoReader, liLength)

        If liLength = 0 Then
          ' A zero length empties the array instead of leaving old elements in place.
          loTGDateTimeArray.Resize(0, False)
        Else
          loTGDateTimeArray.CopyFrom(aoReader.BaseStream, liLength)
        End If

      Case eDataType.DTDouble
        Dim loTGDouble As TGDouble = DirectCast(aoProperty, TGDouble)

        ' For numeric types the header's unit slot is read as the unit. The stored 0 for "no
        ' units" is cast like any other value.
        loTGDouble.SetUnit(DirectCast(aoReader.ReadInt32, eUnit), False)

        ' 8 matches WriteData's serial prefix for Double. Any other length leaves the value unset.
        If aoReader.ReadInt32 = 8 Then
          loTGDouble.SetValue(aoReader.ReadDouble)
        End If

      Case eDataType.DTDoubleArray
        Dim loTGDoubleArray As TGDoubleArray = DirectCast(aoProperty, TGDoubleArray)

        loTGDoubleArray.SetUnit(DirectCast(aoReader.ReadInt32, eUnit), False)

        liLength = aoReader.ReadInt32
        CheckLength(aoReader, liLength)

        ' The length is in bytes; WriteData writes 8 times the element count. For example, 3
        ' doubles give 24.
        loTGDoubleArray.CopyFrom(aoReader.BaseStream, liLength)

      Case eDataType.DTInt32, eDataType.DTInheritedInt32
        Dim loTGInt32 As TGInt32 = DirectCast(aoProperty, TGInt32)

        aoReader.ReadInt32() 'Read and discard the property inheritance length.
        liLength = aoReader.ReadInt32

        If liLength = 4 Then
          loTGInt32.SetValue(aoReader.ReadInt32)
        End If

      Case eDataType.DTInt32Array, eDataType.DTInheritedInt32Array
        Dim loTGInt32Array As TGInt32Array = DirectCast(aoProperty, TGInt32Array)

        aoReader.ReadInt32() 'Read and discard the property inheritance length.

        liLength = aoReader.ReadInt32
        CheckLength(aoReader, liLength)

        loTGInt32Array.CopyFrom(aoReader.BaseStream, liLength)

      Case eDataType.DTSingle
        Dim loTGSingle As TGSingle = DirectCast(aoProperty, TGSingle)

        loTGSingle.SetUnit(DirectCast(aoReader.ReadInt32, eUnit), False)

        If aoReader.ReadInt32 = 4 Then
          loTGSingle.SetValue(aoReader.ReadSingle)
        End If

      Case eDataType.DTSingleArray
        Dim loTGSingleArray As TGSingleArray = DirectCast(aoProperty, TGSingleArray)

        loTGSingleArray.SetUnit(DirectCast(aoReader.ReadInt32, eUnit), False)

        liLength = aoReader.ReadInt32
        CheckLength(aoReader, liLength)

        loTGSingleArray.CopyFrom(aoReader.BaseStream, liLength)

      Case eDataType.DTString
        Dim loTGString As TGString = DirectCast(aoProperty, TGString)

        aoReader.ReadInt32() 'Read and discard the property inheritance length.
        liLength = aoReader.ReadInt32

        CheckLength(aoReader, liLength)

        If liLength <> 0 Then
          laData = aoReader.ReadBytes(liLength)
          loTGString.SetValue(moUTF8Encoder.GetString(laData, 0, liLength))
        End If

      Case eDataType.DTStringArray
        Dim loTGStringArray As TGStringArray = DirectCast(aoProperty, TGStringArray)

        aoReader.ReadInt32() 'Read and discard the property inheritance length.
        liLength = aoReader.ReadInt32
        CheckLength(aoReader, liLength)

        If liLength = 0 Then
          loTGStringArray.Resize(0, False)
        Else
          laData = aoReader.ReadBytes(liLength)
          ' The reverse of WriteData's tab join. For example, the bytes of "a<tab>b" give {"a",
          ' "b"}. An element that itself contained a tab comes back as two elements.
          laStringData = moASCIIEncoder.GetString(laData, 0, liLength).Split(ControlChars.Tab)
          loTGStringArray.SetValues(laStringData)
        End If

    End Select

    ' This point is reached only when no exception was thrown.
    aoProperty.Ready = True
  End Sub

  ''' <summary>
  ''' This overload includes mapped data by default. The single-property two-argument overload
  ''' excludes it.
  ''' </summary>
  Public Shared Sub Write(aoProperties As IEnumerable(Of PropertyBase), aoWriter As BinaryWriter)
    Write(aoProperties, aoWriter, True)
  End Sub

  ''' <summary>Writes a block of properties to the supplied stream.</summary>
  ''' <param name="aoProperties">Properties that are to be written.</param>
  ''' <param name="aoWriter">Writer stream.</param>
  ''' <param name="aIncludeMappedData">True if mapped data should be output; False if not.</param>
  Public Shared Sub Write(aoProperties As IEnumerable(Of PropertyBase), aoWriter As BinaryWriter, aIncludeMappedData As Boolean)
    ' A VB Static local is initialised once per method, so each Write overload keeps its own
    ' marker bytes.
    Static saDATS As Byte() = moASCIIEncoder.GetBytes("DATS")

    ' Output is a run of records, each marker, header and data. The marker comes first so a reader
    ' can check it before calling ReadSerialBlock.
    For Each loProp As PropertyBase In aoProperties
      aoWriter.Write(saDATS)

      ' In serial mode the header ends after the unit slot, and WriteData supplies each length
      ' prefix.
      WriteHeader(aoWriter, loProp, True)

      WriteData(aoWriter, loProp, True, aIncludeMappedData)
    Next
  End Sub

  '----------------------------------------------------------------------------------------------------------------------------------
  ''' <summary>Writes a property's meta information and property's data.</summary>
  ''' <param name="aoWriter">BinaryWriter.</param>
  ''' <param name="aoProperty">The property have meta information and data output.</param>
  ''' <param name="aIncludeMappedData">Boolean to determine if mapped data should be output.</param>
  Public Shared Sub Write(aoProperty As PropertyBase, aoWriter As BinaryWriter, aIncludeMappedData As Boolean)
    Static saDATS As Byte() = moASCIIEncoder.GetBytes("DATS")

    aoWriter.Write(saDATS)
    WriteHeader(aoWriter, aoProperty, True)
    WriteData(aoWriter, aoProperty, True, aIncludeMappedData)

  End Sub

  ''' <summary>Short forms: WriteData/WriteHeader write parallel data (no serial prefixes) as ReadParallelData reads it; no mapped data.</summary>
  Public Shared Sub Write(aoProperty As PropertyBase, aoWriter As BinaryWriter)
    Write(aoProperty, aoWriter, False)
  End Sub

  Public Shared Sub WriteData(aoBinaryWriter As BinaryWriter, aoProperty As PropertyBase)
    WriteData(aoBinaryWriter, aoProperty, False, False)
  End Sub

  Public Shared Sub WriteHeader(aoBinaryWriter As BinaryWriter, aoProperty As PropertyBase)
    WriteHeader(aoBinaryWriter, aoProperty, False)
  End Sub

  '----------------------------------------------------------------------------------------------------------------------------------
  Public Shared Sub WriteData(aoBinaryWriter As BinaryWriter, aoProperty As PropertyBase, abIsSerial As Boolean, aIncludeMappedData As Boolean)
    ' abIsSerial controls most length prefixes. aIncludeMappedData decides whether mapped array
    ' contents are copied out.
    Select Case aoProperty.DataType
      Case eDataType.DTByte, eDataType.DTInheritedByte
        Dim loByte As TGByte = DirectCast(aoProperty, TGByte)

        ' The literal is an Integer, so BinaryWriter writes a 4-byte length here, the one
        ' ReadSerialData reads.
        If abIsSerial Then aoBinaryWriter.Write(1)

        aoBinaryWriter.Write(loByte.GetValue)

      Case eDataType.DTByteArray, eDataType.DTInheritedByteArray
        Dim loByteArray As TGByteArray = DirectCast(aoProperty, TGByteArray)

        If abIsSerial Then aoBinaryWriter.Write(loByteArray.Length)

        ' For a mapped array written without mapped data, the serial length prefix is still
        ' written but no payload bytes follow.
        If Not loByteArray.IsMapped OrElse aIncludeMappedData Then loByteArray.CopyTo(aoBinaryWriter.BaseStream)

      Case eDataType.DTBoolean
        Dim loBoolean As TGBoolean = DirectCast(aoProperty, TGBoolean)

        If abIsSerial Then aoBinaryWriter.Write(1)

        ' ciTrue and ciFalse are Byte constants, so exactly one byte is written.
        If loBoolean.GetValue Then
          aoBinaryWriter.Write(ciTrue)
        Else
          aoBinaryWriter.Write(ciFalse)
        End If

      Case eDataType.DTDateTime
        Dim loDateTime As TGDateTime = DirectCast(aoProperty, TGDateTime)

        If abIsSerial Then aoBinaryWriter.Write(8)

        aoBinaryWriter.Write(loDateTime.GetValue.Ticks)

      Case eDataType.DTDateTimeArray
        Dim loDateTimeArray As TGDateTimeArray = DirectCast(aoProperty, TGDateTimeArray)

        ' The byte count is 8 per element. For example, 3 dates give 24.
        If abIsSerial Then aoBinaryWriter.Write(loDateTimeArray.Length * 8) 'Write io length.

        If Not loDateTimeArray.IsMapped OrElse aIncludeMappedData Then loDateTimeArray.CopyTo(aoBinaryWriter.BaseStream)

      Case eDataType.DTDouble
        Dim loDouble As TGDouble = DirectCast(aoProperty, TGDouble)

        If abIsSerial Then aoBinaryWriter.Write(8)

        aoBinaryWriter.Write(loDouble.GetValue)

      Case eDataType.DTDoubleArray
        Dim loDoubleArray As TGDoubleArray = DirectCast(aoProperty, TGDoubleArray)

        If abIsSerial Then aoBinaryWriter.Write(8 * loDoubleArray.Length)

        If Not loDoubleArray.IsMapped OrElse aIncludeMappedData Then loDoubleArray.CopyTo(aoBinaryWriter.BaseStream)

      Case eDataType.DTInt32, eDataType.DTInheritedInt32
        Dim loInt32 As TGInt32 = DirectCast(aoProperty, TGInt32)

        If abIsSerial Then aoBinaryWriter.Write(4)

        aoBinaryWriter.Write(loInt32.GetValue)

      Case eDataType.DTInt32Array, eDataType.DTInheritedInt32Array
        Dim loInt32Array As TGInt32Array = DirectCast(aoProperty, TGInt32Array)

        ' This length is written whether or not abIsSerial is set, so parallel output also carries
        ' it.
        aoBinaryWriter.Write(4 * loInt32Array.Length)

        If Not loInt32Array.IsMapped OrElse aIncludeMappedData Then loInt32Array.CopyTo(aoBinaryWriter.BaseStream)

      Case eDataType.DTSingle
        Dim loSingle As TGSingle = DirectCast(aoProperty, TGSingle)

        If abIsSerial Then aoBinaryWriter.Write(4)

        aoBinaryWriter.Write(loSingle.GetValue)

      Case eDataType.DTSingleArray
        Dim loSingleArray As TGSingleArray = DirectCast(aoProperty, TGSingleArray)

        ' As with Int32 arrays, the byte length is written in both modes.
        aoBinaryWriter.Write(4 * loSingleArray.Length)

        If Not loSingleArray.IsMapped OrElse aIncludeMappedData Then loSingleArray.CopyTo(aoBinaryWriter.BaseStream)

      Case eDataType.DTString
        Dim laStringData() As Byte
        Dim loString As TGString = DirectCast(aoProperty, TGString)

        ' An empty string is written as a zero length with no bytes. The length is written in both
        ' modes, as both readers expect.
        If loString.Length = 0 Then
          laStringData = Array.Empty(Of Byte)()
        Else
          laStringData = moUTF8Encoder.GetBytes(loString.GetValue)
        End If

        aoBinaryWriter.Write(laStringData.Length)
        aoBinaryWriter.Write(laStringData)

      Case eDataType.DTStringArray
        Dim laStringData() As Byte
        Dim loStringArray As TGStringArray = DirectCast(aoProperty, TGStringArray)

        If loStringArray.Length = 0 Then
          laStringData = Array.Empty(Of Byte)()
        Else
          ' The elements are joined with tabs, so {"a", "b"} becomes "a<tab>b", 3 bytes.
          ' ASCIIEncoding writes any non-ASCII character as '?'.
          Dim lsData As String = String.Join(vbTab, loStringArray.GetValues)

          laStringData = moASCIIEncoder.GetBytes(lsData)
        End If

        ' Only the serial layout prefixes the byte count; parallel output is the bare bytes.
        If abIsSerial Then aoBinaryWriter.Write(laStringData.Length)

        aoBinaryWriter.Write(laStringData)
    End Select

  End Sub

  '----------------------------------------------------------------------------------------------------------------------------------
  Private Shared Function TranslateDataTypeToTDS(aiDataType As eDataType) As eTDSDataType
    ' Inherited kinds are written under their base TDS code, so a reader that creates the property
    ' gets the base kind.
    Select Case aiDataType
      Case eDataType.DTInheritedByte : Return eTDSDataType.TDSByte
      Case eDataType.DTInheritedInt32 : Return eTDSDataType.TDSInt32
      Case eDataType.DTInheritedInt32Array : Return eTDSDataType.TDSInt32Array
      Case eDataType.DTInheritedByteArray : Return eTDSDataType.TDSByteArray
      ' Every other value keeps its number. This relies on eDataType and eTDSDataType sharing
      ' codes 1 through 13.
      Case Else : Return CType(aiDataType, eTDSDataType)
    End Select
  End Function

  ''' <summary>Writes the meta information contained in the supplied property.</summary>
  ''' <param name="aoBinaryWriter">Writer stream.</param>
  ''' <param name="aoProperty">Property that is  to have its meta info written.</param>
  Public Shared Sub WriteHeader(aoBinaryWriter As BinaryWriter, aoProperty As PropertyBase, abIsSerial As Boolean)
    ' The serial header is ID, type code, name length, name bytes and unit slot. For the name "X"
    ' that is 4+4+4+1+4 = 17 bytes.
    aoBinaryWriter.Write(aoProperty.ID)
    aoBinaryWriter.Write(CInt(TranslateDataTypeToTDS(aoProperty.DataType)))
    Dim laData() As Byte = moUTF8Encoder.GetBytes(aoProperty.Name)
    aoBinaryWriter.Write(laData.Length)

    If laData.Length > 0 Then
      aoBinaryWriter.Write(laData)
    End If

    Dim loNP As INumericProperty = TryCast(aoProperty, INumericProperty)
    ' 0 is written when the property is not numeric or has no units, which keeps the slot present
    ' for every type.
    If loNP Is Nothing OrElse Not loNP.NumericInfo.HasUnits Then
      aoBinaryWriter.Write(0)
    Else
      aoBinaryWriter.Write(CInt(loNP.NumericInfo.Unit.ID))
    End If

    ' Serial headers stop here. Parallel headers add the per-type Int32 below.
    If abIsSerial Then Exit Sub

    Select Case aoProperty.DataType
      Case eDataType.DTBoolean
        aoBinaryWriter.Write(4)

      Case eDataType.DTByte, eDataType.DTInheritedByte
        aoBinaryWriter.Write(1)

      ' Array types add nothing to the parallel header.
      Case eDataType.DTByteArray, eDataType.DTInt32Array, eDataType.DTInheritedByteArray, eDataType.DTInheritedInt32Array, eDataType.DTDateTimeArray, eDataType.DTSingleArray, eDataType.DTDoubleArray, eDataType.DTStringArray

      Case eDataType.DTDateTime
        aoBinaryWriter.Write(19)

      Case eDataType.DTDouble
        aoBinaryWriter.Write(8)

      Case eDataType.DTInt32, eDataType.DTInheritedInt32
        aoBinaryWriter.Write(4)

      Case eDataType.DTSingle
        aoBinaryWriter.Write(4)

      Case eDataType.DTString
        aoBinaryWriter.Write(0)
    End Select

  End Sub
End Class
