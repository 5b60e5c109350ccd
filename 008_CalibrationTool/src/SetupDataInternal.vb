' Holds an instrument's setup as plain fields: identity and version strings at the top, and per
' platform a PlatformData with channels, filter, calibration points, ranges and per-channel
' equalization strings. Each type has a <> operator that compares field by field, with = defined
' as its negation. Each type's CopyTo writes into a destination that must already exist. The
' index-based Set and Get methods reach into PlatformsData, which PlatformCountSet must have grown
' first. Some setters keep related fields in step, such as the calibration point count or the
' range count.
Imports System.IO.Ports
Public Class SetupDataInternal


#Region "Public Classes"

    ''' <summary>
    ''' Calibration of one platform, with up to nine points at CalPoints indexes 0 to 8;
    ''' CalPointCount is the highest index in use, not the number of points.
    ''' </summary>
    Public Class CCalibrationData
        Public Calibrated As Boolean
        Public CalibratedInfoValid As Boolean
        Public CalZoneG As String

        Public CalPointCount As Integer

        ''' <summary>
        ''' Nine structures, all fields 0 until set.
        ''' </summary>
        Public CalPoints(8) As CalPoint


        ''' <summary>
        ''' Calibrated counts only when both sides mark it valid; points 0 through CalPointCount are
        ''' compared, so value2 needs at least as many points as value1.
        ''' </summary>
        Public Shared Operator <>(ByVal value1 As CCalibrationData, ByVal value2 As CCalibrationData) As Boolean
            If value1.CalibratedInfoValid And value2.CalibratedInfoValid Then
                If value1.Calibrated <> value2.Calibrated Then Return True
            End If

            If value1.CalZoneG <> value2.CalZoneG Then Return True
            If value1.CalPointCount <> value2.CalPointCount Then Return True

            ' Inclusive bound: a CalPointCount of 2 compares points 0, 1 and 2.
            For I As Integer = 0 To value1.CalPointCount
                If value1.CalPoints(I) <> value2.CalPoints(I) Then Return True
            Next

            Return False
        End Operator

        Public Shared Operator =(ByVal value1 As CCalibrationData, ByVal value2 As CCalibrationData) As Boolean
            Return Not (value1 <> value2)
        End Operator

        ''' <summary>
        ''' Dest must already exist; all nine points are copied whatever CalPointCount is.
        ''' </summary>
        Public Sub CopyTo(ByRef Dest As CCalibrationData)
            Dest.Calibrated = Calibrated
            Dest.CalibratedInfoValid = CalibratedInfoValid
            Dest.CalZoneG = CalZoneG
            Dest.CalPointCount = CalPointCount
            For I = 0 To CalPoints.GetUpperBound(0) 'There is always this size in Dest
                ' Array elements are passed ByRef, so each point is written into Dest's own array.
                CalPoints(I).CopyTo(Dest.CalPoints(I))
            Next
        End Sub

        Public Structure CalPoint
            Public SampleWeight As Integer
            Public AdcValue As Integer

            Public Shared Shadows Operator <>(ByVal value1 As CalPoint, ByVal value2 As CalPoint) As Boolean
                If value1.SampleWeight <> value2.SampleWeight Then Return True
                If value1.AdcValue <> value2.AdcValue Then Return True

                Return False
            End Operator

            Public Shared Shadows Operator =(ByVal value1 As CalPoint, ByVal value2 As CalPoint) As Boolean
                Return Not (value1 <> value2)
            End Operator

            Public Sub CopyTo(ByRef CalPointDest As CalPoint)
                CalPointDest.SampleWeight = SampleWeight
                CalPointDest.AdcValue = AdcValue
            End Sub

        End Structure

        ''' <summary>
        ''' Example: points (0, 100), (500, 2000), (1000, 4000) with CalPointCount 2 pass; setting
        ''' the last AdcValue to 2000 fails the rising check. Point 0 is never tested for a zero
        ''' AdcValue.
        ''' </summary>
        Public Function IsValidData() As Boolean 'CSD_Calibrated & W1 < W2 < W3 & AV1 < AV2 < AV3
            ' A count of 0 means only the base point, which cannot form a valid calibration.
            If CalPointCount < 1 Then Return False
            For I = 1 To CalPointCount
                If CalPoints(I).SampleWeight <= CalPoints(I - 1).SampleWeight Then Return False
                If CalPoints(I).AdcValue = 0 Then Return False
                If CalPoints(I).AdcValue <= CalPoints(I - 1).AdcValue Then Return False
            Next

            Return True
        End Function

    End Class

    Public Class PlatformData
        Public ChannelCount As Integer
        Public PlatformType As SetupData.TypeOfPlatform
        Public WeightUnit As Integer
        Public DecimalCount As Integer
        Public Gain As Integer

        ''' <summary>
        ''' A structure, so each PlatformData holds its own filter values.
        ''' </summary>
        Public Filter As FilterAlfaTrim

        Public CalibrationData As CCalibrationData

        Public MultiRange As Integer
        Public RangeCount As Integer
        Public RangeDivs(2) As RangeDiv
        ''' <summary>
        ''' One string per channel; it starts as a single Nothing slot until ChannelCountSet or
        ''' EqualizCoeffSet resizes it.
        ''' </summary>
        Public EqualizCoeff(0) As String

        ''' <summary>
        ''' Gain, Filter, MultiRange, RangeCount and RangeDivs keep their zero defaults.
        ''' </summary>
        Public Sub New()
            ChannelCount = 0
            PlatformType = SetupData.TypeOfPlatform.Analog
            WeightUnit = 0
            DecimalCount = 0

            CalibrationData = New CCalibrationData
        End Sub

        ''' <summary>
        ''' Only the first RangeCount range entries take part, so RangeCount must stay within 0 to
        ''' 3, while every equalization string is compared.
        ''' </summary>
        Public Shared Operator <>(ByVal value1 As PlatformData, ByVal value2 As PlatformData) As Boolean
            If value1.ChannelCount <> value2.ChannelCount Then Return True
            If value1.PlatformType <> value2.PlatformType Then Return True
            If value1.DecimalCount <> value2.DecimalCount Then Return True
            If value1.WeightUnit <> value2.WeightUnit Then Return True
            If value1.Gain <> value2.Gain Then Return True
            If value1.Filter <> value2.Filter Then Return True
            If value1.CalibrationData <> value2.CalibrationData Then Return True
            If value1.MultiRange <> value2.MultiRange Then Return True
            If value1.RangeCount <> value2.RangeCount Then Return True
            For I As Integer = 0 To value1.RangeCount - 1
                If (value1.RangeDivs(I) <> value2.RangeDivs(I)) Then Return True
            Next

            ' Lengths are checked first, so the element loop stays within value2's array.
            If value1.EqualizCoeff.Length <> value2.EqualizCoeff.Length Then Return True
            For I = 0 To value1.EqualizCoeff.GetUpperBound(0)
                If value1.EqualizCoeff(I) <> value2.EqualizCoeff(I) Then Return True
            Next

            Return False
        End Operator

        Public Shared Operator =(ByVal value1 As PlatformData, ByVal value2 As PlatformData) As Boolean
            Return Not (value1 <> value2)
        End Operator

        ''' <summary>
        ''' A range value and its division; RangeDivs holds three of these.
        ''' </summary>
        Public Structure RangeDiv
            Public Range As Integer
            Public Div As Integer

            Public Shared Shadows Operator <>(ByVal value1 As RangeDiv, ByVal value2 As RangeDiv) As Boolean
                If value1.Range <> value2.Range Then Return True
                If value1.Div <> value2.Div Then Return True

                Return False
            End Operator

            Public Shared Shadows Operator =(ByVal value1 As RangeDiv, ByVal value2 As RangeDiv) As Boolean
                Return Not (value1 <> value2)
            End Operator

            Public Sub CopyTo(ByRef RangeDivDest As RangeDiv)
                RangeDivDest.Range = Range
                RangeDivDest.Div = Div
            End Sub

        End Structure

        ''' <summary>
        ''' Filter settings, compared and copied as four integers.
        ''' </summary>
        Public Structure FilterAlfaTrim
            Public Rate As Integer
            Public WindowSize As Integer
            Public AverageSize As Integer
            Public PitSize As Integer

            Public Shared Shadows Operator <>(ByVal value1 As FilterAlfaTrim, ByVal value2 As FilterAlfaTrim) As Boolean
                If value1.Rate <> value2.Rate Then Return True
                If value1.WindowSize <> value2.WindowSize Then Return True
                If value1.AverageSize <> value2.AverageSize Then Return True
                If value1.PitSize <> value2.PitSize Then Return True

                Return False
            End Operator

            Public Shared Shadows Operator =(ByVal value1 As FilterAlfaTrim, ByVal value2 As FilterAlfaTrim) As Boolean
                Return Not (value1 <> value2)
            End Operator

            Public Sub CopyTo(ByRef Dest As FilterAlfaTrim)
                Dest.Rate = Rate
                Dest.WindowSize = WindowSize
                Dest.AverageSize = AverageSize
                Dest.PitSize = PitSize
            End Sub

        End Structure

        ''' <summary>
        ''' Copies only the calibration, into Dest's existing CCalibrationData.
        ''' </summary>
        Public Sub CopyCalDataTo(ByRef Dest As PlatformData)
            CalibrationData.CopyTo(Dest.CalibrationData)
        End Sub

        Public Sub CopyTo(ByRef Dest As PlatformData)
            Dest.ChannelCount = ChannelCount
            Dest.PlatformType = PlatformType
            Dest.WeightUnit = WeightUnit
            Dest.DecimalCount = DecimalCount
            Dest.WeightUnit = WeightUnit
            Dest.Gain = Gain

            ' Dest.Filter is a structure field passed ByRef, so the values land in Dest itself.
            Filter.CopyTo(Dest.Filter)

            CopyCalDataTo(Dest)

            Dest.MultiRange = MultiRange

            Dest.RangeCount = RangeCount

            ' All three range entries are copied, not only the first RangeCount.
            For I = 0 To RangeDivs.GetUpperBound(0)
                RangeDivs(I).CopyTo(Dest.RangeDivs(I))
            Next

            ' A destination of a different length gets a new array of the source's length, so the
            ' loop below stays within both arrays.
            If Dest.EqualizCoeff.Length <> EqualizCoeff.Length Then
                Dest.EqualizCoeff = New String(EqualizCoeff.GetUpperBound(0)) {}
            End If

            For I = 0 To Dest.EqualizCoeff.GetUpperBound(0)
                Dest.EqualizCoeff(I) = EqualizCoeff(I)
            Next

        End Sub
    End Class

#End Region


#Region "Properties"

    Public HardwareId As String = ""
    Public SerialNumber As String
    Public ApplicationVersion As String
    Public CommonLibVersion As String = ""
    Public SetupVersion As String = "?"
    Public UseZoneG As String = "0.0?"

    Public DigitalCellBrandIndex As Integer = 0

    Public PlatformCount As Integer = 0
    Public PlatformNumMax As Integer = 0 'Max platform number (index)
    ''' <summary>
    ''' Indexed by platform; PlatformCountSet is the only method here that allocates or grows it.
    ''' </summary>
    Public PlatformsData() As PlatformData

#End Region

    ''' <summary>
    ''' Compares identity fields and counts first, then every slot of value1's PlatformsData; that
    ''' array must be allocated, and value2's must be at least as long.
    ''' </summary>
    Public Shared Operator <>(ByVal value1 As SetupDataInternal, ByVal value2 As SetupDataInternal) As Boolean
        If value1.HardwareId <> value2.HardwareId Then Return True
        If value1.SerialNumber <> value2.SerialNumber Then Return True
        If value1.ApplicationVersion <> value2.ApplicationVersion Then Return True
        If value1.CommonLibVersion <> value2.CommonLibVersion Then Return True
        If value1.SetupVersion <> value2.SetupVersion Then Return True
        If value1.UseZoneG <> value2.UseZoneG Then Return True
        If value1.DigitalCellBrandIndex <> value2.DigitalCellBrandIndex Then Return True
        If value1.PlatformCount <> value2.PlatformCount Then Return True
        If value1.PlatformNumMax <> value2.PlatformNumMax Then Return True

        For I As Integer = 0 To value1.PlatformsData.GetUpperBound(0)
            If value1.PlatformsData(I) <> value2.PlatformsData(I) Then Return True
        Next

        Return False
    End Operator

    Public Shared Operator =(ByVal value1 As SetupDataInternal, ByVal value2 As SetupDataInternal) As Boolean
        Return Not (value1 <> value2)
    End Operator

    ''' <summary>
    ''' Grows PlatformsData only when NewPlatformCount exceeds its length, and never shrinks it.
    ''' Example: from Nothing, a count of 2 gives an upper bound of 2, so slots 0, 1 and 2 each get
    ''' a new PlatformData; a later count of 1 changes only PlatformCount.
    ''' </summary>
    Public Sub PlatformCountSet(ByVal NewPlatformCount As Integer)
        Dim OldPlatformCount = If(PlatformsData Is Nothing, 0, PlatformsData.Length)
        If NewPlatformCount > OldPlatformCount Then
            ReDim Preserve PlatformsData(NewPlatformCount)
            ' Only slots added by the grow get new objects; existing platforms keep their data.
            For I As Integer = OldPlatformCount To PlatformsData.GetUpperBound(0)
                PlatformsData(I) = New PlatformData()
            Next
        End If

        PlatformCount = NewPlatformCount
    End Sub

    Public Function PlatformCountGet() As Integer
        Return PlatformCount
    End Function

    Public Function PlatformIsValid(ByVal PlatformIdx As Integer) As Boolean
        ' ChannelCount converts to Boolean: any nonzero count gives True, and 0 gives False.
        Return PlatformsData(PlatformIdx).ChannelCount
    End Function

    Public Sub ChannelCountSet(ByVal PlatformIdx As Integer, ByVal NewChannelCount As Integer)
        PlatformsData(PlatformIdx).ChannelCount = NewChannelCount
        ' Example: one coefficient slot and a new count of 4 grows the array to indexes 0 to 3,
        ' keeping slot 0; a count of 0 leaves an empty array.
        If NewChannelCount <> PlatformsData(PlatformIdx).EqualizCoeff.GetLength(0) Then
            ReDim Preserve PlatformsData(PlatformIdx).EqualizCoeff(NewChannelCount - 1)
            For I = 0 To PlatformsData(PlatformIdx).EqualizCoeff.GetUpperBound(0)
                ' Only slots still Nothing are filled, so coefficients already held are untouched.
                If PlatformsData(PlatformIdx).EqualizCoeff(I) Is Nothing Then PlatformsData(PlatformIdx).EqualizCoeff(I) = New String(String.Empty)
            Next
        End If

    End Sub

    Public Function ChannelCountGet(ByVal PlatformIdx As Integer) As Integer
        Return PlatformsData(PlatformIdx).ChannelCount
    End Function

    Public Sub EqualizCoeffSet(ByVal PlatformIdx As Integer, ByVal ChannelIdx As Integer, ByVal Coeff As String)
        ' Grows the array to fit ChannelIdx without changing ChannelCount; slots skipped in
        ' between stay Nothing.
        If ChannelIdx > PlatformsData(PlatformIdx).EqualizCoeff.GetUpperBound(0) Then
            ReDim Preserve PlatformsData(PlatformIdx).EqualizCoeff(ChannelIdx)
        End If

        PlatformsData(PlatformIdx).EqualizCoeff(ChannelIdx) = Coeff
    End Sub

    Public Function EqualizCoeffGet(ByVal PlatformIdx As Integer, ByVal ChannelIdx As Integer) As String
        Return PlatformsData(PlatformIdx).EqualizCoeff(ChannelIdx)
    End Function

    Public Function MultirangeGet(ByVal PlatformIdx As Integer) As Integer
        Return PlatformsData(PlatformIdx).MultiRange
    End Function

    Public Sub MultirangeSet(ByVal PlatformIdx As Integer, ByVal NewMultirange As Integer)
        ' Values outside 0 to 2 are stored as 0; the string "0" converts to the Integer field.
        If (0 <= NewMultirange) And (NewMultirange <= 2) Then
            PlatformsData(PlatformIdx).MultiRange = NewMultirange
        Else
            PlatformsData(PlatformIdx).MultiRange = "0"
        End If
        ' A multirange of 0 forces a single range.
        If PlatformsData(PlatformIdx).MultiRange = "0" Then
            PlatformsData(PlatformIdx).RangeCount = 1
        End If
    End Sub

    Public Sub RangeCountSet(ByVal PlatformIdx As Integer, ByVal NewRangeCount As Integer)
        PlatformsData(PlatformIdx).RangeCount = NewRangeCount
    End Sub

    Public Function RangeCountGet(ByVal PlatformIdx) As Integer
        Return PlatformsData(PlatformIdx).RangeCount
    End Function

    Public Sub RangeSet(ByVal PlatformIdx As Integer, ByVal RangeIdx As Integer, ByVal Range As Integer)
        ' RangeIdx must be within 0 to 2, the bounds of RangeDivs.
        PlatformsData(PlatformIdx).RangeDivs(RangeIdx).Range = Range

        RangeCountCalc(PlatformIdx)
    End Sub

    Public Function RangeGet(ByVal PlatformIdx As Integer, ByVal RangeIdx As Integer) As Integer
        Return PlatformsData(PlatformIdx).RangeDivs(RangeIdx).Range
    End Function

    Public Sub DivSet(ByVal PlatformIdx As Integer, ByVal RangeIdx As Integer, ByVal Div As Integer)
        PlatformsData(PlatformIdx).RangeDivs(RangeIdx).Div = Div

        RangeCountCalc(PlatformIdx)
    End Sub

    Public Function DivGet(ByVal PlatformIdx As Integer, ByVal RangeIdx As Integer) As Integer
        Return PlatformsData(PlatformIdx).RangeDivs(RangeIdx).Div
    End Function

    Public Sub CalPointCountSet(ByVal PlatformIdx As Integer, ByVal NewCalPointCount As Integer)
        ' Stores the highest point index in use, not a count; 8 is the largest index that
        ' CalPoints holds.
        PlatformsData(PlatformIdx).CalibrationData.CalPointCount = NewCalPointCount
    End Sub

    Public Function CalPointCountGet(ByVal PlatformIdx As Integer) As Integer
        Return PlatformsData(PlatformIdx).CalibrationData.CalPointCount
    End Function

    Public Sub CalPointSampleWeightSet(ByVal PlatformIdx As Integer, ByVal CalPointIdx As Integer, ByVal NewSampleWeightSet As Integer)
        PlatformsData(PlatformIdx).CalibrationData.CalPoints(CalPointIdx).SampleWeight = NewSampleWeightSet
        ' Raises CalPointCount to CalPointIdx when the index is beyond it, and never lowers it.
        ' Example: with a count of 1, writing index 3 sets the count to 3, and point 2 keeps what
        ' it held.
        If PlatformsData(PlatformIdx).CalibrationData.CalPointCount < CalPointIdx Then PlatformsData(PlatformIdx).CalibrationData.CalPointCount = CalPointIdx
    End Sub

    Public Function CalPointSampleWeightGet(ByVal PlatformIdx As Integer, ByVal CalPointIdx As Integer) As Integer
        ' Returns 0 when the point array is Nothing instead of indexing into it.
        If PlatformsData(PlatformIdx).CalibrationData.CalPoints Is Nothing Then
            Return 0
        Else
            Return PlatformsData(PlatformIdx).CalibrationData.CalPoints(CalPointIdx).SampleWeight
        End If
    End Function

    Public Sub CalPointAdcValueSet(ByVal PlatformIdx As Integer, ByVal CalPointIdx As Integer, ByVal NewAdcValue As Integer)
        ' Unlike the weight setter, this leaves CalPointCount unchanged.
        PlatformsData(PlatformIdx).CalibrationData.CalPoints(CalPointIdx).AdcValue = NewAdcValue
    End Sub

    Public Function CalPointAdcValueGet(ByVal PlatformIdx As Integer, ByVal CalPointIdx As Integer) As Integer
        If PlatformsData(PlatformIdx).CalibrationData.CalPoints Is Nothing Then
            Return 0
        Else
            Return PlatformsData(PlatformIdx).CalibrationData.CalPoints(CalPointIdx).AdcValue
        End If
    End Function

    ''' <summary>
    ''' Dest must already exist. PlatformCount reaches Dest through PlatformCountSet, so Dest's
    ''' array grows if needed before the platforms are copied into it.
    ''' </summary>
    Public Sub CopyTo(ByRef SetupDataInternalDest As SetupDataInternal)
        SetupDataInternalDest.HardwareId = HardwareId
        SetupDataInternalDest.SerialNumber = SerialNumber
        SetupDataInternalDest.ApplicationVersion = ApplicationVersion
        SetupDataInternalDest.CommonLibVersion = CommonLibVersion
        SetupDataInternalDest.SetupVersion = SetupVersion
        SetupDataInternalDest.UseZoneG = UseZoneG
        SetupDataInternalDest.DigitalCellBrandIndex = DigitalCellBrandIndex
        SetupDataInternalDest.PlatformNumMax = PlatformNumMax

        SetupDataInternalDest.PlatformCountSet(PlatformCount) 'Adjust dimension in Dest

        ' The loop runs to Dest's upper bound, so the source must have at least as many platform
        ' slots.
        For I = 0 To SetupDataInternalDest.PlatformsData.GetUpperBound(0) 'There is always this size in Dest
            PlatformsData(I).CopyTo(SetupDataInternalDest.PlatformsData(I))
        Next
    End Sub

    Public Function IsSameCalibrationData(ByVal SetupDataSrc As SetupDataInternal, ByVal PlatformIdx As Integer)
        ' Uses CCalibrationData's = operator, so Calibrated matters only when both sides mark it
        ' valid.
        Return SetupDataSrc.PlatformsData(PlatformIdx).CalibrationData = PlatformsData(PlatformIdx).CalibrationData
    End Function

    Public Function IsSameFilter(ByVal SetupDataSrc As SetupDataInternal, ByVal PlatformIdx As Integer)
        Return SetupDataSrc.PlatformsData(PlatformIdx).Filter = PlatformsData(PlatformIdx).Filter
    End Function

    ''' <summary>
    ''' Compares only the identity and version strings; UseZoneG, DigitalCellBrandIndex and the
    ''' platform data play no part.
    ''' </summary>
    Public Function IsSameInstrument(ByVal SetupDataSrc As SetupDataInternal) As Boolean
        If SetupDataSrc.HardwareId <> HardwareId Then Return False
        If SetupDataSrc.SerialNumber <> SerialNumber Then Return False
        If SetupDataSrc.ApplicationVersion <> ApplicationVersion Then Return False
        If SetupDataSrc.CommonLibVersion <> CommonLibVersion Then Return False
        If SetupDataSrc.SetupVersion <> SetupVersion Then Return False

        Return True
    End Function

    Private Sub RangeCountCalc(ByVal PlatformIdx As Integer)

    End Sub

End Class
