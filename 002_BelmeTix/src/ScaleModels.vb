' Loads instrument model definitions from a models.xml file, taken from either the
' Customization\Instruments folder or the Instruments folder, and keeps one SModel per MODEL
' element in document order, exposed through Models. Each SModel holds the values read from its
' child elements, can be sorted by the description text in a chosen language column, and reports
' whether a model name is in its UPDATABLEFROM list. The shared ReadVersionInfo works apart from
' the loaded list. It parses another XML file, takes the ver attribute of its last element and,
' when the model or a linked model matches, splits that value into version and language parts.
Imports System.Globalization
Imports System.Xml
Imports System.IO

Public Class ScaleModels

    ''' <summary>
    ''' Grows by one slot per MODEL element, so indexes follow document order with no gaps; it also
    ''' stays Nothing when the root has children but none of them is a MODEL element.
    ''' </summary>
    Private mModels() As SModel

    ''' <summary>
    ''' dallaza_only always uses the Instruments folder. dallaza_if_no_custom switches to it when
    ''' the custom file exists but fails to parse. If the chosen file is missing or fails to parse,
    ''' mModels stays Nothing rather than an empty array.
    ''' </summary>
    Public Sub New(ByVal dallaza_if_no_custom As Boolean, Optional ByVal dallaza_only As Boolean = False)
        ' basepath must always move together with path, because IMAGE values are resolved against
        ' it; a custom models.xml therefore takes its images from the custom folder too.
        Dim path As String = Application.StartupPath & "\Customization\Instruments\models.xml"
        Dim basepath As String = Application.StartupPath & "\Customization\Instruments\"
        'First load models definitions
        If (dallaza_only OrElse Not File.Exists(path)) Then
            path = Application.StartupPath & "\Instruments\models.xml"
            basepath = Application.StartupPath & "\Instruments\"
        ElseIf (dallaza_if_no_custom) Then
            Dim dummy As New Xml.XmlDocument
            Try
                dummy.Load(path)
            Catch ex As Exception
                path = Application.StartupPath & "\Instruments\models.xml"
                basepath = Application.StartupPath & "\Instruments\"
            End Try
        End If
        ' If the fallback file is also missing, or the chosen file fails to parse, the constructor
        ' returns with nothing loaded.
        If (File.Exists(path)) Then
            Dim doc As New Xml.XmlDocument()
            Try
                doc.Load(path)
            Catch ex As Exception
                Exit Sub
            End Try
            ' The root is taken as the document's last node, so a comment or processing
            ' instruction after the closing MODELS element makes the name check fail and loads
            ' nothing.
            Dim NodeModels As Xml.XmlNode = doc.LastChild
            If (NodeModels.Name.ToUpper(CultureInfo.InvariantCulture) = "MODELS" AndAlso NodeModels.ChildNodes.Count > 0) Then
                Dim NodeModel As Xml.XmlNode
                Dim ind As Integer = 0
                For Each NodeModel In NodeModels.ChildNodes
                    If (NodeModel.Name.ToUpper(CultureInfo.InvariantCulture) = "MODEL") Then
                        Dim virtual As New SModel
                        ' Unknown element names are ignored; a repeated NAME, IMAGE or similar
                        ' element overwrites the earlier value.
                        For Each field As Xml.XmlNode In NodeModel.ChildNodes
                            Select Case field.Name.ToUpper(CultureInfo.InvariantCulture)
                                Case "NAME"
                                    virtual.Name = field.InnerText
                                Case "DESCRIPTION"
                                    ' With per-language child elements this builds a 2 x n array:
                                    ' row 0 holds the language and row 1 the text. For two entries
                                    ' marked "en" and "it", Description(0,1) = "it". Plain text,
                                    ' or none, gives a single column with an empty language.
                                    If (field.FirstChild IsNot Nothing AndAlso field.FirstChild.HasChildNodes) Then
                                        Dim ind1 As Integer = 0
                                        For Each element As Xml.XmlNode In field.ChildNodes
                                            Dim lang As String = element.Attributes("language").Value
                                            Dim desc As String = element.InnerText
                                            ' ReDim Preserve may only change the last dimension,
                                            ' which is why languages are columns and the two rows
                                            ' stay fixed.
                                            ReDim Preserve virtual.Description(1, ind1)
                                            virtual.Description(0, ind1) = lang
                                            virtual.Description(1, ind1) = desc
                                            ind1 += 1
                                        Next
                                    Else
                                        virtual.Description = New String(1, 0) {}
                                        virtual.Description(0, 0) = ""
                                        virtual.Description(1, 0) = field.InnerText
                                    End If
                                Case "FROMVERSION"
                                    virtual.FromVersion = field.InnerText
                                Case "IMAGE"
                                    ' Image ends up either as a full path to a file that exists
                                    ' and loads as a Bitmap, or as an empty string; the Bitmap is
                                    ' only a load test and is not kept.
                                    virtual.Image = basepath & field.InnerText
                                    If (Not File.Exists(virtual.Image)) Then
                                        virtual.Image = ""
                                    Else
                                        Try
                                            Dim dummy As New Bitmap(virtual.Image)
                                        Catch ex As Exception
                                            virtual.Image = ""
                                        End Try
                                    End If
                                Case "WEIGHT06"
                                    ' Any text other than true, in any letter case, leaves
                                    ' Weight06 at its default of False.
                                    If (field.InnerText.ToUpper(CultureInfo.InvariantCulture) = "TRUE") Then
                                        virtual.Weight06 = True
                                    End If
                                Case "UPDATABLEFROM"
                                    Dim str As String = field.InnerText.ToUpper(CultureInfo.InvariantCulture)
                                    If (str Is Nothing OrElse str = "") Then Continue For
                                    ' Names are uppercased and split on commas with empty pieces
                                    ' dropped, so "a,,b" yields A and B; surrounding spaces are
                                    ' kept.
                                    Dim splitted() As String = str.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                                    ' Only the first non-empty UPDATABLEFROM element counts; later
                                    ' ones are ignored once the list exists.
                                    If (splitted.Length > 0 AndAlso virtual.UpdatableFromModels Is Nothing) Then
                                        virtual.UpdatableFromModels = New List(Of String)

                                        For Each name As String In splitted
                                            virtual.UpdatableFromModels.Add(name)
                                        Next
                                    End If
                                Case "LINKEDTO"
                                    virtual.LinkedTo = field.InnerText.ToUpper(CultureInfo.InvariantCulture)
                                Case "NEWHEADERS"
                                    virtual.NewHeaders = field.InnerText.ToUpper(CultureInfo.InvariantCulture)
                            End Select
                        Next
                        ReDim Preserve Me.mModels(ind)
                        Me.mModels(ind) = virtual
                        ind += 1
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the internal array itself, which is Nothing when no model was loaded.
    ''' </summary>
    Public ReadOnly Property Models() As SModel()
        Get
            Return Me.mModels
        End Get
    End Property

    Public Class SModel
        Implements IComparable

        Public Name As String
        Public Description(,) As String
        Public FromVersion As String
        Public Image As String
        Public Weight06 As Boolean
        Public LangCompare As Integer = 0
        Public UpdatableFromModels As List(Of String)
        Public LinkedTo As String = ""
        Public NewHeaders As String = ""

        ''' <summary>
        ''' Compares the text row at column LangCompare of both models with the &gt; and &lt; string
        ''' operators, using this instance's LangCompare for both sides; every model compared needs
        ''' a Description with at least LangCompare + 1 columns, or indexing throws.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

            Dim another As SModel = DirectCast(obj, SModel)
            If Me.Description(1, Me.LangCompare) > another.Description(1, Me.LangCompare) Then
                Return 1
            ElseIf Me.Description(1, Me.LangCompare) < another.Description(1, Me.LangCompare) Then
                Return -1
            Else
                Return 0
            End If

        End Function

        ''' <summary>
        ''' Case-insensitive membership test; a missing or empty list gives False. The element is
        ''' uppercased again so the check also holds for names added to the public list directly.
        ''' </summary>
        Public Function IsInUpdatable(ByVal modelname As String) As Boolean
            Dim exit_value As Boolean = False
            If (Me.UpdatableFromModels IsNot Nothing AndAlso Me.UpdatableFromModels.Count > 0) Then
                For Each element As String In Me.UpdatableFromModels
                    If (element.ToUpper(CultureInfo.InvariantCulture) = modelname.ToUpper(CultureInfo.InvariantCulture)) Then
                        exit_value = True
                        Exit For
                    End If
                Next
            End If

            Return exit_value
        End Function
    End Class

    ''' <summary>
    ''' Returns True and fills vers, mver, mlanguage and has_env_version only when the file parses,
    ''' its last element is VERS, FXMLs.XmlVersOk reports XML_STATUS_OK for it and the model
    ''' matches; when any of these checks fails it returns False and the ByRef arguments keep their
    ''' values.
    ''' </summary>
    Public Shared Function ReadVersionInfo(ByVal model As String, ByVal absfilepath As String, ByVal filename As String, ByRef vers As String, ByRef mver As String, ByRef mlanguage As String, ByRef has_env_version As Boolean) As Boolean

        Dim doc As New XmlDocument
        ' The reader detects the encoding from a byte order mark and is closed in Finally whether
        ' or not loading succeeds.
        Dim textreader As New StreamReader(absfilepath, True)
        Try
            doc.Load(textreader)
        Catch ex As Exception
            Return False
        Finally
            textreader.Close()
        End Try

        Try
            ' The version element is the last child of the document's last node; an exception from
            ' here on, such as a missing ver attribute, ends in False.
            Dim myversion As XmlNode = doc.LastChild.LastChild
            If myversion.Name.ToUpper(CultureInfo.InvariantCulture) = "VERS" Then
                Dim tmp_ver As String = myversion.Attributes("ver").Value
                Dim linked_models As String = ""
                If (myversion.Attributes("linkedmodels") IsNot Nothing) Then
                    linked_models = myversion.Attributes("linkedmodels").Value
                End If
                ' Linked model names are split on commas with empty pieces dropped, and are later
                ' matched against model case-sensitively by Array.IndexOf.
                Dim splitted_linked_models() As String = linked_models.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim dummy As String = ""
                If (FXMLs.XmlVersOk(filename, myversion, dummy) = FXMLs.XML_STATUS.XML_STATUS_OK) Then
                    ' The last eight characters of ver hold the version and language parts and the
                    ' rest is the model. For ver M100123456EN the model part is M100, mver becomes
                    ' 123456 and mlanguage EN. A ver shorter than eight characters throws and
                    ' gives False.
                    Dim virtual_model As String = tmp_ver.Substring(0, tmp_ver.Length - 8)
                    If ((virtual_model = model) OrElse (splitted_linked_models IsNot Nothing AndAlso splitted_linked_models.Length > 0 AndAlso Array.IndexOf(Of String)(splitted_linked_models, model) >= 0)) Then
                        If (virtual_model = model) Then
                            vers = tmp_ver
                        Else
                            ' For a linked model the matched linked name replaces the model
                            ' prefix: with ver M100123456EN, linkedmodels M200,M300 and model
                            ' M300, vers becomes M300123456EN.
                            vers = splitted_linked_models(Array.IndexOf(Of String)(splitted_linked_models, model)) & tmp_ver.Substring(virtual_model.Length)
                        End If
                        mver = vers.Substring(vers.Length - 8, 6)
                        mlanguage = vers.Substring(vers.Length - 2, 2)
                        has_env_version = True
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

End Class
