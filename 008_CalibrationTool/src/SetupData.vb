' Presents one instrument's setup as a single object whose named and per-platform indexed
' properties forward to a private SetupDataInternal instance. That instance holds every saved
' value, and it is what gets copied, compared, written to XML and replaced when a file is read.
' The instrument status word is kept in a separate field here, so it is copied and compared but is
' never written or read with the XML. Changing the decimal count can also rescale a platform's
' stored integer ranges and sample weights, and formatting divides those integers by 10 to the
' decimal count to show them.
Imports System
Imports System.Xml.Serialization


Public Class SetupData

  ''' <summary>
  ''' Single status bit (bit 24) that LegalForTrade tests against the parsed instrument status.
  ''' </summary>
  Protected Const INSTRUMENT_STATUS_LEGALFORTRADE As Integer = &H1000000

  Public Enum TypeOfPlatform
    Analog = 0
    Digital = 1
    Isolated = 2
  End Enum

  ''' <summary>
  ''' Holds all serialized setup data; Deserialize replaces this reference with a freshly read
  ''' object, or restores the old one on failure.
  ''' </summary>
  Private M_Internal As SetupDataInternal
  ''' <summary>
  ''' Starts at 0, so LegalForTrade is False until InstrumentStatus is set; this value never reaches
  ''' the XML file.
  ''' </summary>
  Private M_InstrumentStatus As UInteger = 0

  Public ReadOnly Property IsEmpty As Boolean
    Get
      ' A SetupVersion of "?" is the marker for a setup that holds no data.
      Return M_Internal.SetupVersion = "?"
    End Get
  End Property

  Public ReadOnly Property IsFilled As Boolean
    Get
      Return Not IsEmpty
    End Get
  End Property

  Public Property HardwareId As String
    Get
      Return M_Internal.HardwareId
    End Get
    Set(Value As String)
      M_Internal.HardwareId = Value
    End Set
  End Property

  Public Property SerialNumber As String
    Get
      Return M_Internal.SerialNumber
    End Get
    Set(Value As String)
      M_Internal.SerialNumber = Value
    End Set
  End Property

  Public WriteOnly Property InstrumentStatus As String
    Set(Value As String)
      ' The text is parsed as hexadecimal, so "1000000" gives &H1000000 and makes LegalForTrade
      ' True; text that is not valid hex throws a FormatException.
      M_InstrumentStatus = System.Convert.ToUInt32(Value, 16)
    End Set
  End Property

  Public ReadOnly Property LegalForTrade As Boolean
    Get
      Return (M_InstrumentStatus And INSTRUMENT_STATUS_LEGALFORTRADE) <> 0
    End Get
  End Property

  Public Property ApplicationVersion As String
    Get
      Return M_Internal.ApplicationVersion
    End Get
    Set(Value As String)
      M_Internal.ApplicationVersion = Value
    End Set
  End Property

  Public Property CommonLibVersion As String
    Get
      Return M_Internal.CommonLibVersion
    End Get
    Set(Value As String)
      M_Internal.CommonLibVersion = Value
    End Set
  End Property

  Public Property SetupVersion As String
    Get
      Return M_Internal.SetupVersion
    End Get
    Set(Value As String)
      M_Internal.SetupVersion = Value
    End Set
  End Property

  Public Property UseZoneG As String
    Get
      Return M_Internal.UseZoneG
    End Get
    Set(Value As String)
      M_Internal.UseZoneG = Value
    End Set
  End Property

  Public Property DigitalCellBrandValueId As Integer
    Get
      Return M_Internal.DigitalCellBrandIndex
    End Get
    Set(Value As Integer)
      M_Internal.DigitalCellBrandIndex = Value
    End Set
  End Property

  Public Property PlatformCount As Integer
    Get
      Return M_Internal.PlatformCountGet()
    End Get
    Set(value As Integer)
      M_Internal.PlatformCountSet(value)
    End Set
  End Property

  Public Property PlatformNumMax As Integer
    Get
      Return M_Internal.PlatformNumMax
    End Get
    Set(value As Integer)
      M_Internal.PlatformNumMax = value
    End Set
  End Property


  Public ReadOnly Property PlatformUpperBound As Integer
    Get
      ' With no platforms this is -1, so loops from 0 to it run zero times.
      Return PlatformCount - 1
    End Get
  End Property

  Public ReadOnly Property IsValid As Boolean
    Get
      ' Every platform's calibration data must pass IsValidData; with zero platforms the result is
      ' True.
      For i = 0 To PlatformUpperBound
        If Not PlatformData(i).CalibrationData.IsValidData() Then
          Return False
        End If
      Next
      Return True
    End Get
  End Property



  ''' <summary>
  ''' As the default property, indexing the object directly, as in setup(i), reads this Boolean and
  ''' not PlatformData.
  ''' </summary>
  Default Public ReadOnly Property PlatformIsValid(PlatformIdx As Integer) As Boolean
    Get
      Return M_Internal.PlatformIsValid(PlatformIdx)
    End Get
  End Property


  Public ReadOnly Property PlatformData(PlatformIdx As Integer) As SetupDataInternal.PlatformData
    Get
      Return M_Internal.PlatformsData(PlatformIdx)
    End Get
  End Property

  Public Property PlatformType(PlatformIdx As Integer) As TypeOfPlatform
    Get
      Return M_Internal.PlatformsData(PlatformIdx).PlatformType
    End Get
    Set(ByVal Value As TypeOfPlatform)
      M_Internal.PlatformsData(PlatformIdx).PlatformType = Value
    End Set
  End Property

  'With digital instruments, all channels holds the same value for Weight Unit
  Public Property ChannelCount(PlatformIdx As Integer) As Integer
    Get
      Return M_Internal.ChannelCountGet(PlatformIdx)
    End Get
    Set(value As Integer)
      M_Internal.ChannelCountSet(PlatformIdx, value)
    End Set
  End Property

  Public Property WeightUnit(PlatformIdx As Integer) As Integer
    Get
      Return M_Internal.PlatformsData(PlatformIdx).WeightUnit
    End Get
    Set(ByVal Value As Integer)
      M_Internal.PlatformsData(PlatformIdx).WeightUnit = Value
    End Set
  End Property

  Public Property DecimalCount(PlatformIdx As Integer, Optional AdjustWeights As Boolean = False) As Integer
    Get
      ' Only this getter checks the index; an out-of-range platform reads as 0 decimals, which
      ' FormatString and FormatByDecimalCount then use.
      If 0 <= PlatformIdx And PlatformIdx <= M_Internal.PlatformsData.GetUpperBound(0) Then
        Return M_Internal.PlatformsData(PlatformIdx).DecimalCount
      Else
        Return 0
      End If
    End Get
    Set(NewDecimalCount As Integer)
      Dim NewMultiplier As Integer
      Dim NewDivisor As Integer

      Dim OldDecimalCount = M_Internal.PlatformsData(PlatformIdx).DecimalCount

      If NewDecimalCount = OldDecimalCount Then
        Exit Property
      End If

      ' Without rescaling, the stored integers keep their value but are read at the new scale: a
      ' range of 1500 shows as 15.00 at 2 decimals and as 1.500 at 3.
      If Not AdjustWeights Then
        M_Internal.PlatformsData(PlatformIdx).DecimalCount = NewDecimalCount
        Exit Property
      End If

      ' Exactly one of multiplier and divisor differs from 1. Going from 1 to 3 decimals gives
      ' multiplier 100, so a range of 1500 (150.0) becomes 150000 (150.000).
      If NewDecimalCount > OldDecimalCount Then
        NewMultiplier = Me.Power10(NewDecimalCount - OldDecimalCount)
        NewDivisor = 1
      Else
        NewDivisor = Me.Power10(OldDecimalCount - NewDecimalCount)
        NewMultiplier = 1
      End If

      ' The "/" division gives a Double that is converted back to Integer with rounding, not
      ' truncation. Going from 3 to 1 decimals (divisor 100), 1550 becomes 16 and 1234 becomes 12.
      For i As Integer = 0 To Me.RangeUpperBound(PlatformIdx)
        Me.Range(PlatformIdx, i) *= NewMultiplier
        Me.Range(PlatformIdx, i) /= NewDivisor
      Next i

      For i As Integer = 0 To Me.CalPointCount(PlatformIdx)
        ' on adjuste si différent de ZERO NEAR
        If (Me.CalPointSampleWeight(PlatformIdx, i) > 3) Then Me.CalPointSampleWeight(PlatformIdx, i) *= NewMultiplier
        ' The threshold is scaled by the same factor as the weights. Going from 1 to 3 decimals, a
        ' weight of 5 becomes 500, which is above 300 and is then divided by 1. Going from 3 to 1
        ' decimals, a weight of 5000 is multiplied by 1, is above 0.03 and becomes 50.
        If (Me.CalPointSampleWeight(PlatformIdx, i) > 3 * (NewMultiplier / NewDivisor)) Then Me.CalPointSampleWeight(PlatformIdx, i) /= NewDivisor
      Next i

      ' Written only after the rescaling loops finish; if one of them throws, the old count
      ' remains.
      M_Internal.PlatformsData(PlatformIdx).DecimalCount = NewDecimalCount

    End Set
  End Property

  Public Property CalZoneG(PlatformIdx As Integer) As String
    Get
      Return M_Internal.PlatformsData(PlatformIdx).CalibrationData.CalZoneG
    End Get
    Set(Value As String)
      ' Commas are normalised to dots, so "9,81" is stored as "9.81".
      M_Internal.PlatformsData(PlatformIdx).CalibrationData.CalZoneG = Value.Replace(",", ".")
    End Set
  End Property

  Public Property FilterRate(PlatformIdx As Integer) As Integer
    Get
      Return M_Internal.PlatformsData(PlatformIdx).Filter.Rate
    End Get
    Set(Value As Integer)
      M_Internal.PlatformsData(PlatformIdx).Filter.Rate = Value
    End Set
  End Property

  Public Property FilterWindowSize(PlatformIdx As Integer) As Integer
    Get
      Return M_Internal.PlatformsData(PlatformIdx).Filter.WindowSize
    End Get
    Set(Value As Integer)
      M_Internal.PlatformsData(PlatformIdx).Filter.WindowSize = Value
    End Set
  End Property

  Public Property FilterAverageSize(PlatformIdx As Integer) As Integer
    Get
      Return M_Internal.PlatformsData(PlatformIdx).Filter.AverageSize
    End Get
    Set(Value As Integer)
      M_Internal.PlatformsData(PlatformIdx).Filter.AverageSize = Value
    End Set
  End Property

  Public Property FilterPitSize(PlatformIdx As Integer) As Integer
    Get
      Return M_Internal.PlatformsData(PlatformIdx).Filter.PitSize
    End Get
    Set(Value As Integer)
      M_Internal.PlatformsData(PlatformIdx).Filter.PitSize = Value
    End Set
  End Property

  Public Property Gain(PlatformIdx As Integer) As Integer
    Get
      Return M_Internal.PlatformsData(PlatformIdx).Gain
    End Get
    Set(Value As Integer)
      M_Internal.PlatformsData(PlatformIdx).Gain = Value
    End Set
  End Property

  Public Property IsCalibratedInfoValid(PlatformIdx As Integer) As Boolean
    Get
      Return (M_Internal.PlatformsData(PlatformIdx).CalibrationData.CalibratedInfoValid)
    End Get
    Set(Value As Boolean)
      M_Internal.PlatformsData(PlatformIdx).CalibrationData.CalibratedInfoValid = Value
    End Set
  End Property

  Public ReadOnly Property IsCalibrationDataValid(PlatformIdx As Integer) As Boolean
    Get
      Return M_Internal.PlatformsData(PlatformIdx).CalibrationData.IsValidData
    End Get
  End Property

  Public Property PlatformCalibrated(PlatformIdx As Integer) As Boolean
    Get
      ' The Calibrated flag only counts once CalibratedInfoValid is set; otherwise the platform
      ' reads as not calibrated.
      If IsCalibratedInfoValid(PlatformIdx) Then
        Return M_Internal.PlatformsData(PlatformIdx).CalibrationData.Calibrated
      Else
        Return False
      End If
    End Get
    Set(Value As Boolean)
      M_Internal.PlatformsData(PlatformIdx).CalibrationData.Calibrated = Value
      ' Any explicit set, even to False, marks the calibrated info as known; ClearCalibratedInfo
      ' is the way to make it unknown again.
      M_Internal.PlatformsData(PlatformIdx).CalibrationData.CalibratedInfoValid = True
    End Set
  End Property

  Public Property Multirange(PlatformIdx As Integer) As Integer
    Get
      Return M_Internal.MultirangeGet(PlatformIdx)
    End Get
    Set(value As Integer)
      M_Internal.MultirangeSet(PlatformIdx, value)
    End Set
  End Property


  Public Property RangeCount(PlatformIdx As Integer) As Integer
    Get
      Return M_Internal.RangeCountGet(PlatformIdx)
    End Get
    Set(value As Integer)
      M_Internal.RangeCountSet(PlatformIdx, value)
    End Set
  End Property

  Public ReadOnly Property RangeUpperBound(PlatformIdx As Integer) As Integer
    Get
      Return RangeCount(PlatformIdx) - 1
    End Get
  End Property

  Public Property Range(PlatformIdx As Integer, RangeIdx As Integer) As Integer
    Get
      Return M_Internal.RangeGet(PlatformIdx, RangeIdx)
    End Get
    Set(value As Integer)
      M_Internal.RangeSet(PlatformIdx, RangeIdx, value)
    End Set
  End Property


  ''' <summary>
  ''' No type is declared, so this returns Object holding the string from FormatByDecimalCount.
  ''' </summary>
  Public ReadOnly Property RangeFormattedWithDecimals(PlatformIdx As Integer, RangeIdx As Integer)
    Get
      Return FormatByDecimalCount(PlatformIdx, M_Internal.RangeGet(PlatformIdx, RangeIdx))
    End Get
  End Property

  Public ReadOnly Property FormatString(PlatformIdx As Integer) As String
    Get
      ' Always at least one integer digit; each decimal adds a "0" after the point, so 2 decimals
      ' gives "#######0.00".
      Dim Response As String = "#######0"
      If DecimalCount(PlatformIdx) > 0 Then
        Response &= "."
        Dim n As Integer
        For n = 1 To Me.DecimalCount(PlatformIdx)
          Response &= "0"
        Next n
      End If
      Return Response
    End Get
  End Property

  Public ReadOnly Property RangeMaxValue(PlatformIdx As Integer) As Integer
    Get
      ' Reads the entry at index RangeCount - 1, the same slot as RangeUpperBound.
      Return M_Internal.RangeGet(PlatformIdx, RangeCount(PlatformIdx) - 1)
    End Get
  End Property


  Public Property Div(PlatformIdx As Integer, RangeIdx As Integer) As Integer
    Get
      Return M_Internal.DivGet(PlatformIdx, RangeIdx)
    End Get
    Set(value As Integer)
      M_Internal.DivSet(PlatformIdx, RangeIdx, value)
    End Set
  End Property

  Public Property CalPointSampleWeight(PlatformIdx As Integer, CalPointIdx As Integer) As Integer
    Get
      Return M_Internal.CalPointSampleWeightGet(PlatformIdx, CalPointIdx)
    End Get
    Set(value As Integer)
      M_Internal.CalPointSampleWeightSet(PlatformIdx, CalPointIdx, value)
    End Set
  End Property


  Public ReadOnly Property CalPointSampleWeightFormattedWithDecimals(PlatformIdx As Integer, CalPointIdx As Integer) As String
    Get
      Return FormatByDecimalCount(PlatformIdx, M_Internal.CalPointSampleWeightGet(PlatformIdx, CalPointIdx))
    End Get
  End Property


  ''' <summary>
  ''' Declared without a type, so both the getter and the setter work with Object.
  ''' </summary>
  Public Property CalPointCount(PlatformIdx As Integer)
    Get
      Return M_Internal.CalPointCountGet(PlatformIdx)
    End Get
    Set(Value)
      M_Internal.CalPointCountSet(PlatformIdx, Value)
    End Set
  End Property


  Public Property CalPointAdcValue(PlatformIdx As Integer, CalPointIdx As Integer) As Integer
    Get
      Return M_Internal.CalPointAdcValueGet(PlatformIdx, CalPointIdx)
    End Get
    Set(value As Integer)
      M_Internal.CalPointAdcValueSet(PlatformIdx, CalPointIdx, value)
    End Set
  End Property

  Public Property EqualizCoeff(PlatformIdx As Integer, ChannelIdx As Integer) As String
    Get
      Return M_Internal.EqualizCoeffGet(PlatformIdx, ChannelIdx)
    End Get
    Set(value As String)
      M_Internal.EqualizCoeffSet(PlatformIdx, ChannelIdx, value)
    End Set
  End Property

  Public Sub New()
    M_Internal = New SetupDataInternal
  End Sub

  Public Shared Operator <>(value1 As SetupData, value2 As SetupData) As Boolean
    ' Status is compared here first because M_Internal knows nothing of it; the rest is left to
    ' SetupDataInternal's own <> operator.
    If value1.M_InstrumentStatus <> value2.M_InstrumentStatus Then
      Return True
    End If
    Return value1.M_Internal <> value2.M_Internal
  End Operator

  Public Shared Operator =(value1 As SetupData, value2 As SetupData) As Boolean
    ' Defined as the negation of <>, so the two operators can never disagree.
    Return Not (value1 <> value2)
  End Operator

  Public Function IsSameInstrument(SetupDataSrc As SetupData) As Boolean
    Return M_Internal.IsSameInstrument(SetupDataSrc.M_Internal)
  End Function

  Public Function IsSameCalibrationData(SetupDataSrc As SetupData, PlatformIdx As Integer)
    Return M_Internal.IsSameCalibrationData(SetupDataSrc.M_Internal, PlatformIdx)
  End Function

  Public Function IsSameFilter(SetupDataSrc As SetupData, PlatformIdx As Integer)
    Return M_Internal.IsSameFilter(SetupDataSrc.M_Internal, PlatformIdx)
  End Function

  Public Function IsSameExceptUserG(SetupDataSrc As SetupData) As Boolean
    Dim UseZoneG_Save As String
    Dim Result As Boolean

    ' Copying the source's UseZoneG into this object before comparing makes that field match, so
    ' it cannot cause a difference; this object is changed during the call.
    UseZoneG_Save = UseZoneG
    UseZoneG = SetupDataSrc.UseZoneG

    ' This comparison also includes the instrument status, so two setups with different status
    ' words are never reported as the same.
    Result = (SetupDataSrc = Me)

    ' Restores this object's own UseZoneG, so the call leaves no lasting change if the comparison
    ' returns normally.
    UseZoneG = UseZoneG_Save

    Return Result
  End Function

  Public Sub ClearCalibratedInfo(PlatformIdx As Integer)
    M_Internal.PlatformsData(PlatformIdx).CalibrationData.CalibratedInfoValid = False
    M_Internal.PlatformsData(PlatformIdx).CalibrationData.Calibrated = False
  End Sub

  Public Sub CopyCalPointsTo(ByRef SetupDataDest As SetupData, PlatformIdx As Integer)
    ' Copies only one platform's calibration data into the destination's platform at the same
    ' index, so the destination must already have that platform.
    M_Internal.PlatformsData(PlatformIdx).CopyCalDataTo(SetupDataDest.M_Internal.PlatformsData(PlatformIdx))
  End Sub

  Public Sub CopyTo(ByRef SetupDataDest As SetupData)
    ' Copied here because the status lives outside M_Internal and SetupDataInternal.CopyTo cannot
    ' reach it.
    SetupDataDest.M_InstrumentStatus = M_InstrumentStatus
    M_Internal.CopyTo(SetupDataDest.M_Internal)
  End Sub

  ''' <summary>
  ''' Only M_Internal is written, so the instrument status is not saved to the file. Errors are
  ''' passed to the caller.
  ''' </summary>
  Public Sub Serialize(XmlFileName As String)
    Dim Serializer As XmlSerializer
    Serializer = New XmlSerializer(M_Internal.GetType)

    ' The StreamWriter creates or overwrites the file, and Using closes it even when serialization
    ' throws.
    Using TextWriter As New System.IO.StreamWriter(XmlFileName)
      Serializer.Serialize(TextWriter, M_Internal)
    End Using
  End Sub

  Public Function Deserialize(FileName As String) As Boolean

    Dim xs As XmlSerializer
    xs = New XmlSerializer(M_Internal.GetType)
    ' Keeps the current data so that a failed read leaves the object exactly as it was.
    Dim Previous As SetupDataInternal = M_Internal
    Try
      Using fs As New System.IO.StreamReader(FileName)
        M_Internal = Nothing
        ' The Object returned by the serializer is converted implicitly to SetupDataInternal;
        ' M_InstrumentStatus is not touched and keeps its earlier value.
        M_Internal = xs.Deserialize(fs)
      End Using
      Return True
    Catch ex As Exception
      ' On any failure the previous data is put back, the exception goes to
      ' ErrorManager.ReportException, and the caller receives False.
      M_Internal = Previous
      ErrorManager.ReportException(ex, " occurred in SetupData.Deserialize()")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Negative powers give 0, zero gives 1 and 3 gives 1000; powers above 9 exceed Integer and raise
  ''' an OverflowException under default overflow checking.
  ''' </summary>
  Private Function Power10(Power As Integer) As Integer
    If Power < 0 Then
      Return 0
    End If
    If Power = 0 Then
      Return 1
    End If
    Dim Result As Integer = 10
    Power -= 1
    While Power > 0
      Result *= 10
      Power -= 1
    End While
    Return Result
  End Function


  Private Function FormatByDecimalCount(PlatformIdx As Integer, value As Integer) As String
    ' For example, with 2 decimals the value 1234 is divided by 100 and formatted with
    ' "#######0.00" as 12.34, using the current culture's decimal separator.
    Dim divider = Me.Power10(Me.DecimalCount(PlatformIdx))
    Return Format(value / divider, Me.FormatString(PlatformIdx))
  End Function

End Class
