' Loads filter and group definitions from an XML file and exposes the filters of one selected
' group, plus an optional custom filter. SetGroupId and SetChannelCount rebuild the shared filter
' list, trimmed to a count that the group gives for the current channel count. The name list and
' the per-index parameter properties then read from that list. The custom filter is addressed by
' the index just past the last listed filter. Matching a parameter set returns either a listed
' name or the custom name, creating or updating the custom entry on the way.
Imports System.Xml.Serialization
Imports System.IO

Public Class FilterManager

    ''' <summary>
    ''' The constructor replaces this with the deserialized object; the initial instance only
    ''' supplies the type for the serializer.
    ''' </summary>
    Private ReadOnly theFilterCnf As New FilterCnf

    ''' <summary>
    ''' Zero means no group is selected, so the filter list is not rebuilt.
    ''' </summary>
    Private theGroupId As Integer
    Private theChannelCount As Integer

    ''' <summary>
    ''' Stays Nothing until a nonzero group is set; IsAnyFilterAvailable tests exactly this.
    ''' </summary>
    Private theFilterList() As FilterCnf.Filter

    ''' <summary>
    ''' At most one custom filter exists; Nothing when there is none.
    ''' </summary>
    Private theFilterCustom As FilterCnf.Filter


    Public Const FILTER_CUSTOM_NAME As String = "CUSTOM"


    ''' <summary>
    ''' Linear search; the first filter with the Id wins, and Nothing is returned when none matches.
    ''' </summary>
    Private Function GetFilter(ByVal Id As Integer) As FilterCnf.Filter
        For Each FilterItem As FilterCnf.Filter In theFilterCnf.Filters
            If FilterItem.Id = Id Then
                Return FilterItem
            End If
        Next
        Return Nothing
    End Function

    Public Function GetGroup(ByVal Id As Integer) As FilterCnf.Group
        For Each GroupItem As FilterCnf.Group In theFilterCnf.Groups
            If GroupItem.Id = Id Then
                Return GroupItem
            End If
        Next
        Return Nothing
    End Function


    Private Function FilterCustomIsPresent() As Boolean
        Return (theFilterCustom IsNot Nothing)
    End Function


    ''' <summary>
    ''' The custom filter takes the index just past the listed filters. For example, with three
    ''' listed filters (indices 0 to 2), index 3 selects it, which matches its place at the end of
    ''' FilterNames.
    ''' </summary>
    Private Function FilterCustomIndex() As Integer
        Return theFilterList.GetLength(0)
    End Function


    ''' <summary>
    ''' When a custom filter already exists, its values are replaced by the given ones.
    ''' </summary>
    Private Sub FilterCustomAdd(ByVal Rate As Integer, ByVal WindowSize As Integer, ByVal AverageSize As Integer, ByVal PitSize As Integer)

        If FilterCustomIsPresent() = False Then

            theFilterCustom = New FilterCnf.Filter
        End If
        With theFilterCustom
            ' Id 0 and the CUSTOM name set it apart from the configured filters.
            .Id = 0
            .Name = FILTER_CUSTOM_NAME
            .Rate = Rate
            .Win = WindowSize
            .Ave = AverageSize
            .Pit = PitSize
        End With
    End Sub


    Public Sub FilterCustomRemove(Optional ByRef FilterCombos() As ComboBox = Nothing)

        If FilterCustomIsPresent() Then

            theFilterCustom = Nothing
        End If

        If FilterCombos IsNot Nothing Then

            For Each FilterCombo As ComboBox In FilterCombos

                ' Only a trailing CUSTOM entry is removed, matching FilterNames, which appends the
                ' custom name last. The count check avoids indexing an empty combo.
                If FilterCombo.Items.Count >= 1 AndAlso FilterCombo.Items(FilterCombo.Items.Count - 1) = FILTER_CUSTOM_NAME Then

                    FilterCombo.Items.RemoveAt(FilterCombo.Items.Count - 1)
                End If
            Next
        End If
    End Sub

    Public Sub New(ByVal XmlFileFullPath As String)

        Dim Serializer As XmlSerializer = New XmlSerializer(theFilterCnf.GetType)
        Dim Reader As StreamReader = New StreamReader(XmlFileFullPath)
        Try
            ' The Finally closes the reader even when deserialization throws.
            theFilterCnf = Serializer.Deserialize(Reader)
        Finally
            Reader.Close()
        End Try

        ' Starts at one channel until SetChannelCount changes it.
        theChannelCount = 1
    End Sub


    Private Function GetFiltersInGroup(ByVal Id As Integer, Optional ByVal ChannelCount As Integer = 1) As List(Of FilterCnf.Filter)

        Dim theGroup As FilterCnf.Group = GetGroup(Id)
        If theGroup Is Nothing Then Return Nothing

        Dim theFilterGroup As New List(Of FilterCnf.Filter)

        ' The group indexed by the channel count gives how many references to take. For example, 2
        ' with four references keeps the first two. With 0 or less, the countdown never reaches 0
        ' and every reference is taken.
        Dim NbFilter As Integer = theGroup(ChannelCount)

        For Each FilterRef As FilterCnf.FilterRef In theGroup.FilterRefs

            ' A reference whose Id matches no filter adds Nothing to the list.
            theFilterGroup.Add(GetFilter(FilterRef.Id))
            NbFilter -= 1
            If NbFilter = 0 Then Exit For
        Next

        Return theFilterGroup
    End Function


    Public Sub SetGroupId(ByVal GroupId As Integer)

        theGroupId = GroupId
        If theGroupId <> 0 Then
            ' Group 0 leaves the current list as it is. The list is built with theChannelCount.
            theFilterList = GetFiltersInGroup(GroupId, theChannelCount).ToArray
        End If
    End Sub


    Public Sub SetChannelCount(ByVal ChannelCount As Integer)

        theChannelCount = ChannelCount
        If theGroupId <> 0 Then
            ' Rebuilt so the list follows the new channel count for the already selected group.
            theFilterList = GetFiltersInGroup(theGroupId, theChannelCount).ToArray
        End If
    End Sub


    Default Public ReadOnly Property FilterNames(ByVal ChannelCount As Integer) As String()
        Get

            Dim theFilterNames As New List(Of String)

            ' The count comes from the ChannelCount argument, not theChannelCount. A count of 0
            ' lists every filter in theFilterList.
            Dim NbFilter As Integer = GetGroup(theGroupId)(ChannelCount)

            For Each Filter As FilterCnf.Filter In theFilterList

                theFilterNames.Add(Filter.Name)
                If NbFilter <> 0 Then
                    NbFilter -= 1
                    If NbFilter = 0 Then Exit For
                End If
            Next

            If FilterCustomIsPresent() Then
                theFilterNames.Add(theFilterCustom.Name)
            End If

            Return theFilterNames.ToArray
        End Get
    End Property


    Public ReadOnly Property Rate(ByVal FilterIndex As Integer) As Integer
        Get
            ' An index equal to the list length selects the custom filter; any other index goes to
            ' the list and must be in its range.
            If FilterIndex = FilterCustomIndex() Then
                Return theFilterCustom.Rate
            Else
                Return theFilterList(FilterIndex).Rate
            End If
        End Get
    End Property


    Public ReadOnly Property WinSize(ByVal FilterIndex As Integer) As Integer
        Get
            If FilterIndex = FilterCustomIndex() Then
                Return theFilterCustom.Win
            Else
                Return theFilterList(FilterIndex).Win
            End If
        End Get
    End Property


    Public ReadOnly Property AvgSize(ByVal FilterIndex As Integer) As Integer
        Get
            If FilterIndex = FilterCustomIndex() Then
                Return theFilterCustom.Ave
            Else
                Return theFilterList(FilterIndex).Ave
            End If
        End Get
    End Property


    Public ReadOnly Property PitSize(ByVal FilterIndex As Integer) As Integer
        Get
            If FilterIndex = FilterCustomIndex() Then
                Return theFilterCustom.Pit
            Else
                Return theFilterList(FilterIndex).Pit
            End If
        End Get
    End Property


    Public ReadOnly Property IsAnyFilterAvailable() As Boolean
        Get
            Return (theFilterList IsNot Nothing)
        End Get
    End Property


    ''' <summary>
    ''' With no match, a custom filter is added, or an existing one given the new values, and
    ''' CUSTOM is returned.
    ''' </summary>
    Public Function FilterFindNameByParamsOrAddCustom(ByVal Rate As Integer, ByVal WindowSize As Integer, ByVal AverageSize As Integer, ByVal PitSize As Integer) As String
        Dim Filter As FilterCnf.Filter
        'check the filter in the list


        For Each Filter In theFilterList
            With Filter
                ' All four parameters must be equal, and the first listed filter that matches is
                ' returned. The custom filter itself is not searched, so a repeated custom set
                ' just overwrites it.
                If .Rate = Rate And .Win = WindowSize And .Ave = AverageSize And .Pit = PitSize Then
                    Return .Name
                End If
            End With
        Next

        'No filter of the list matches: add a custom filter
        FilterCustomAdd(Rate, WindowSize, AverageSize, PitSize)
        'return the filter name
        Return FILTER_CUSTOM_NAME
    End Function
End Class
