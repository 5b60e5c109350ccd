''' <summary>
''' The filter presets of _FilterCnf.xct (XmlSerializer): the filters, and the groups that list the
''' filters an instrument model offers, cut to a count that depends on the number of channels.
''' </summary>
Public Class FilterCnf

    Public Class Filter
        Public Id As Integer
        Public Name As String
        Public Rate As Integer
        Public Win As Integer
        Public Ave As Integer
        Public Pit As Integer
    End Class

    Public Class FilterRef
        Public Id As Integer
    End Class

    ''' <summary>
    ''' How many filters of the group are offered with ChannelCount channels.
    ''' </summary>
    Public Class FilterCount
        Public ChannelCount As Integer
        Public Count As Integer
    End Class

    Public Class Group
        Public Id As Integer
        Public FilterRefs() As FilterRef
        Public FilterCounts() As FilterCount

        ''' <summary>
        ''' The number of filters offered with ChannelCount channels; 0, the count for a channel
        ''' count that is not listed, means all of them.
        ''' </summary>
        Default Public ReadOnly Property FilterCountFor(ByVal ChannelCount As Integer) As Integer
            Get
                If FilterCounts IsNot Nothing Then
                    For Each Item As FilterCount In FilterCounts
                        If Item.ChannelCount = ChannelCount Then Return Item.Count
                    Next
                End If
                Return 0
            End Get
        End Property
    End Class

    Public Filters() As Filter
    Public Groups() As Group

End Class
