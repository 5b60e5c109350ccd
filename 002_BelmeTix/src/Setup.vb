' Holds one scale setup as Motorola S2 record text in m_Value. It stores that text in the SETUPS
' table and moves it to and from the instrument, .mot files and XML files. Editing works on a flat
' hex copy: MotFrameFilter joins the records into one address-ordered hex string, the elements of
' the XML definition chosen by XmlSetupFile read and patch that string, and SaveElement or MakeMot
' turn it back into records. The shared SetupElement.SetupString must hold the flat string before
' elements load or read values. XML export and import name nodes in the same element order, which
' Update relies on to carry a setup across firmware definitions.
Imports System.Text
Imports ScaleTools

Public Class Setup
    Inherits Base

#Region "Setup Globalization Vriables"
    ''' <summary>
    ''' Default English texts, each passed with its dictionary key to FMain.Dictionary.GetText; the
    ''' {0} and {1} placeholders are filled by String.Format where the text is shown.
    ''' </summary>
    Private Const DTXT_EDIT_SETUP As String = "Edit selected setup"
    Private Const DTXT_DIFFERENT_SCALE_SETUP As String = "Setup management not allowed." + ControlChars.NewLine + "The setup is related to the scale '{0}'" + ControlChars.NewLine + "while the selected scale is '{1}'." + ControlChars.NewLine + "Update the setup to the selected scale?"
    Private Const DTXT_NOT_AVAILABLE_XML As String = "XML file for the scale '{0}' not found." + ControlChars.NewLine + "Update non allowed."
    Private Const DTXT_SU_UPDATE_ERROR As String = "Setup update error ({0})." + ControlChars.NewLine + "Update non allowed."
    Private Const DTXT_UPDATE_SUCCESFUL As String = "Setup update successful."
    Private Const DTXT_UPDATE_SUCCESFUL_NEW_PARAMS As String = "In the new setup some parameters miss." + ControlChars.NewLine + "Look at the red ones."
    Private Const DTXT_SETUP_EXPORT As String = "Setup export file"
    Private Const DTXT_NOT_AVAILABLE_XML_EXPORT As String = "XML file for the scale '{0}' not found." + ControlChars.NewLine + "Xml export non allowed."
    Private Const DTXT_UPDATE_SUCCESFUL_NO_VALUES As String = "In the new setup some parameters have a wrong value. Look at the orange ones."
    Private Const DTXT_MINMAX_CHANGED As String = "In some parameters the minimum and/or maximum values are changed. Look at the green ones."
    Private Const DTXT_IMPORT_NOVER_MATCH As String = "Software's version of the importing configuration does not match the one of the current scale!" + ControlChars.NewLine + "Continue?"
    Private Const DTXT_PARTIAL_IMPORT As String = "The importing configuration is a partial one." + ControlChars.NewLine + "Continue?"
#End Region

    ''' <summary>
    ''' Indexes into the two candidate arrays of XmlSetupFile, in search priority order. Each suffix
    ''' lists the version fields joined into the file name; for example PATH_N_R_S_B_L joins
    ''' firmware name, release, subrelease, bug release and language. INST_ members index the
    ''' candidates built in a subfolder.
    ''' </summary>
    Private Enum XML_SEARCH_PATHS
        PATH_N_R_S_B_L = 0
        PATH_N_R_S_B
        PATH_N_R_S_L
        PATH_N_R_S
        PATH_N_R_L
        PATH_N_R
        PATH_N_L
        PATH_N

        INST_PATH_N_R_S_B_L
        INST_PATH_N_R_S_B
        INST_PATH_N_R_S_L
        INST_PATH_N_R_S
        INST_PATH_N_R_L
        INST_PATH_N_R
        INST_PATH_N_L
        INST_PATH_N

        ''' <summary>
        ''' Not a path: its value 16 is the length of both candidate arrays, and the bound of every
        ''' search loop.
        ''' </summary>
        NUM_SEARCH
    End Enum
    ''' <summary>
    ''' The numeric value is what appears as {0} in the update error message, so 1, 2 and 3 tell the
    ''' three failing steps of Update apart.
    ''' </summary>
    Private Enum UPDATE_ERROR
        DELETE_ERROR = 1
        EXPORT_ERROR
        IMPORT_ERROR
    End Enum
    ''' <summary>
    ''' Result of Update. EditItem stops on FAILURE and, on NEW_PARAMS, hands the elements to the
    ''' editor so the flagged ones can be shown.
    ''' </summary>
    Public Enum UPDATE_SETUP
        FAILURE = 0
        SUCCESSFUL
        NEW_PARAMS
    End Enum

#Region " Member variables "
    Private m_ID As Integer
    Private m_Scale As Scale
    ''' <summary>
    ''' Setup as S2 record text, each record ending in CRLF; MotFrameFilter, SaveElement and
    ''' ImportMot all scan for that CRLF.
    ''' </summary>
    Private m_Value As String = ""
    Private m_Name As String = ""
    Private m_Notes As String = ""
    ''' <summary>
    ''' Code of the scale the setup was made for; EditItem compares its first 12 characters, and
    ''' Update reads it as name, release, subrelease and bug release fields.
    ''' </summary>
    Private m_SetupScale As String = ""
    Private m_SetDefault As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so element progress is forwarded through this object's OnProgress.
    ''' </summary>
    Private WithEvents m_Elements As SetupElements
    Public Event OnProgress(ByVal Message As String)
    Private WithEvents ReadCommand As Dallaza.Instruments.CommCommandReadSetup
    Private WithEvents WriteCommand As Dallaza.Instruments.CommCommandWriteSetup
    Private SetupLength As Integer
    ''' <summary>
    ''' Used only as the progress denominator when a communication command reports no total length.
    ''' </summary>
    Private SetupLengthWithCS As Integer = 3078
    Private SetupLengthWithoutCS As Integer = 3072
    Private SetupLengthWithCSandIntes As Integer = 3090
    ''' <summary>
    ''' Error number of the last Read; zero means success. Write does not update it.
    ''' </summary>
    Private mLastException As Integer
    ''' <summary>
    ''' Node names that ImportXml could not find in the file; reset to Nothing at the start of each
    ''' import.
    ''' </summary>
    Private mNotFoundElements As String()
#End Region

#Region " Public Properties "
    Public Property Elements() As SetupElements
        Get
            Return m_Elements
        End Get
        Set(ByVal Value As SetupElements)
            m_Elements = Value
        End Set
    End Property


#End Region

#Region "Costructors"
    Sub New()

    End Sub
    Public Sub New(ByVal sc As Scale)
        m_Scale = sc
    End Sub
#End Region

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            ' String.Compare returns a non-zero integer when the strings differ, which converts to
            ' True, so the field is assigned only on a difference.
            If String.Compare(m_Value, Value) Then
                m_Value = Value
            End If
        End Set
    End Property

    Public Property Scale() As Scale
        Get
            Return m_Scale
        End Get
        Set(ByVal Value As Scale)
            m_Scale = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return m_Notes
        End Get
        Set(ByVal Value As String)
            m_Notes = Value
        End Set
    End Property

    Public Property SetupScale() As String
        Get
            Return m_SetupScale
        End Get
        Set(ByVal value As String)
            m_SetupScale = value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Public Property SetDefault() As Boolean
        Get
            Return m_SetDefault
        End Get
        Set(ByVal Value As Boolean)
            m_SetDefault = Value
        End Set
    End Property

    Public ReadOnly Property LastException() As Integer
        Get
            Return mLastException
        End Get
    End Property

    Public ReadOnly Property NotFoundElements() As String()
        Get
            Return mNotFoundElements
        End Get
    End Property


    Public Function Save() As Boolean

        Dim Sqlcommand As String
        Dim m_DataManager As DataManager = DataManager.getSingletonDataManager()

        ' A zero ID means the setup has no row yet, so it is inserted; any other ID updates that
        ' row. Name and notes pass through CText.ToUnicode before FormatSQL, while value and scale
        ' code pass through FormatSQL only.
        If m_ID = 0 Then
            Sqlcommand = "INSERT INTO SETUPS (STP_NAME, ID_SCL, STP_VALUE, STP_NOTES, STP_SCLVER) VALUES ( '" + _
                            m_DataManager.FormatSQL(CText.ToUnicode(m_Name.ToString)) + "'," + _
                            m_Scale.ID.ToString + ",'" + _
                            m_DataManager.FormatSQL(m_Value.ToString) + "','" + _
                            m_DataManager.FormatSQL(CText.ToUnicode(m_Notes.ToString)) + "','" + _
                            m_DataManager.FormatSQL(m_SetupScale) + _
                        "') "
            If m_DataManager.ExecuteCommand(Sqlcommand) Then
                ' The new row's ID is taken as the highest ID in SETUPS after the insert, so later
                ' saves of this object go through the UPDATE branch.
                m_ID = m_DataManager.ExecuteScalar("SELECT Max(ID) as MAXID From SETUPS")
            Else
                Throw New Exception("Cannot Save Data!" + ControlChars.CrLf + _
                                    "(" + DataManager.DBErrorMessage + ")" + ControlChars.CrLf)
            End If
        Else
            Sqlcommand = "UPDATE SETUPS SET " + _
                        "STP_NAME = '" + m_DataManager.FormatSQL(CText.ToUnicode(m_Name.ToString)) + "', " + _
                        "ID_SCL = " + m_Scale.ID.ToString + ", " + _
                        "STP_VALUE = '" + m_DataManager.FormatSQL(m_Value.ToString) + "', " + _
                        "STP_NOTES = '" + m_DataManager.FormatSQL(CText.ToUnicode(m_Notes.ToString)) + "', " + _
                        "STP_SCLVER = '" + m_DataManager.FormatSQL(m_SetupScale) + "' " + _
                        "WHERE ID = " + m_ID.ToString + " "

            If Not m_DataManager.ExecuteCommand(Sqlcommand) Then
                Throw New Exception("Cannot Save Data!" + ControlChars.CrLf + _
                                    "(" + DataManager.DBErrorMessage + ")" + ControlChars.CrLf)
            End If
        End If
        ' Runs after either branch succeeds; a failed command throws before this point, so the
        ' scale is only touched after a stored save.
        m_Scale.UpdateCustomerDate()

        Return True
    End Function

    Public Sub Reload()
        ' Refreshes only the setup text from the database; name and notes are left as they are.
        Dim m_Reader As OleDb.OleDbDataReader = DataManager.getSingletonDataManager().ExecuteQuery("SELECT * From Setups WHERE ID  = " + m_ID.ToString + " ")
        m_Reader.Read()
        ' When no row matches the ID, m_Value keeps its previous content.
        If m_Reader.HasRows Then
            m_Value = m_Reader("STP_VALUE").ToString
        End If
        m_Reader.Close()
    End Sub

#Region "Overridable methods"
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim item As New ListViewItem With {.Text = m_Name}
            item.SubItems.Add(m_Notes)
            ' Same image index as the tree node built in Node, so list and tree show the same
            ' icon.
            item.ImageIndex = 3
            ' The tag carries this object so handlers of the list can reach the setup behind the
            ' item.
            item.Tag = Me
            Return item
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get
            Dim mnu As New ContextMenu
            mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_EDIT_SETUP", DTXT_EDIT_SETUP), AddressOf m_MenuEdit_Click)
            Return mnu
        End Get
    End Property
    Private Sub m_MenuEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The context menu offers only editing, which runs the same checks as a direct EditItem
        ' call.
        EditItem()
    End Sub

    Public Overrides Function EditItem() As Boolean
        Dim returnval As Boolean = False
        Dim elems As SetupElements = Nothing

#Region "Check target scale for allowing setup management"
        'verify the scale the setup refers to looking at the related strings 
        'should not concern "based" on the concept that a setup file can always be loaded
        If m_SetupScale <> "" Then
            ' Builds a 12-character code from characters 10 to 17 and 4 to 7 of Version.ay, the
            ' same layout Update stores at the start of SetupScale, so a freshly updated setup
            ' passes this test.
            Dim scale_code As String = m_Scale.Version.ay.Substring(10, 8) + m_Scale.Version.ay.Substring(4, 4)
            ' Substring requires m_SetupScale to be at least 12 characters long whenever it is
            ' non-empty.
            Dim setup_code As String = m_SetupScale.Substring(0, 12)
            If scale_code <> setup_code Then
                ' Both codes are shown as their first 10 characters, a dot, then the last 2; a
                ' 12-character code "ABCDEFGHIJKL" is shown as "ABCDEFGHIJ.KL".
                If MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_DIFFERENT_SCALE_SETUP", DTXT_DIFFERENT_SCALE_SETUP), setup_code.Substring(0, 10) + "." + setup_code.Substring(10, 2), scale_code.Substring(0, 10) + "." + scale_code.Substring(10, 2)), _
                                   Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    ' Update migrates m_Value to the selected scale's definition, saves it, and
                    ' reports whether any parameter needs attention.
                    Dim ret_update As UPDATE_SETUP = Update(m_SetupScale)
                    Select Case ret_update
                        Case UPDATE_SETUP.FAILURE
                            Return False
                        Case UPDATE_SETUP.NEW_PARAMS
                            ' With NEW_PARAMS the editor receives the elements Update flagged; on
                            ' SUCCESSFUL elems stays Nothing and the editor loads its own.
                            elems = m_Elements
                    End Select
                Else
                    Return False
                End If
            End If
        End If
#End Region

        Dim fSetup As New FSetup
        ' OnRefresh runs only when the editor reports a change; the form is disposed whichever way
        ' it closes.
        If fSetup.EDIT(m_Scale, Me, elems) Then
            OnRefresh()
            returnval = True
        End If
        fSetup.Dispose()
        Return returnval
    End Function

    Public Overrides ReadOnly Property IDChild() As Integer
        Get
            Return m_ID
        End Get
    End Property

    'the criteria is - try to load the most updated (setup only) file at the same or lower revision and never at different major release
    Public Function XmlSetupFile() As String
        ' Builds 16 candidate file names for the scale and, when the scale has a linked
        ' instrument, 16 more for it. It returns the first existing file, checking every scale
        ' candidate before any instrument candidate, or "" when none exists.
        Dim i As Integer
        Dim path_setup As String = Application.StartupPath + "\Setups\"
        Dim path_setup_fwnameonly As String = Application.StartupPath + "\Setups\" + m_Scale.Version.Firmware_Name.ToString.Trim + "\"
        Dim path_inst_setup As String = ""

        'search setup xml file

        Dim search_paths As String() = New String(XML_SEARCH_PATHS.NUM_SEARCH - 1) {}
        ' Stays all Nothing when no linked instrument is found, so the later loops over it find no
        ' file.
        Dim inst_search_paths As String() = New String(XML_SEARCH_PATHS.NUM_SEARCH - 1) {}

        ' The instrument folder comes from LinkedInstrument(False) and, if that is empty, from
        ' LinkedInstrument(True); an empty folder disables the whole instrument search.
        If m_Scale.LinkedInstrument(False) <> "" Then path_inst_setup = Application.StartupPath + "\Setups\" + m_Scale.LinkedInstrument(False).Trim + "\"
        If path_inst_setup = "" Then
            If m_Scale.LinkedInstrument(True) <> "" Then path_inst_setup = Application.StartupPath + "\Setups\" + m_Scale.LinkedInstrument(True).Trim + "\"
        End If

        ' Candidates go from most to least specific. With firmware name "ABC", release "01",
        ' subrelease "02", bug release "03" and language "EN", this first candidate is
        ' Setups\ABC010203EN.XML and the last root candidate is Setups\ABC.XML.
        search_paths(XML_SEARCH_PATHS.PATH_N_R_S_B_L) = path_setup + m_Scale.Version.Firmware_Name.ToString + _
                                                        m_Scale.Version.Firmware_Release.ToString + _
                                                        m_Scale.Version.Firmware_SubRelease.ToString + _
                                                        m_Scale.Version.Firmware_BugRelease.ToString + _
                                                        m_Scale.Version.Language.ToString + ".XML"
        If path_inst_setup <> "" Then
            ' Instrument candidates in the root folder use the same version fields as the scale's,
            ' with the instrument name in place of the firmware name.
            inst_search_paths(XML_SEARCH_PATHS.PATH_N_R_S_B_L) = path_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                              m_Scale.Version.Firmware_Release.ToString + _
                                                              m_Scale.Version.Firmware_SubRelease.ToString + _
                                                              m_Scale.Version.Firmware_BugRelease.ToString + _
                                                              m_Scale.Version.Language.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.PATH_N_R_S_B) = path_setup + m_Scale.Version.Firmware_Name.ToString + _
                                                        m_Scale.Version.Firmware_Release.ToString + _
                                                        m_Scale.Version.Firmware_SubRelease.ToString + _
                                                        m_Scale.Version.Firmware_BugRelease.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.PATH_N_R_S_B) = path_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                              m_Scale.Version.Firmware_Release.ToString + _
                                                              m_Scale.Version.Firmware_SubRelease.ToString + _
                                                              m_Scale.Version.Firmware_BugRelease.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.PATH_N_R_S_L) = path_setup + m_Scale.Version.Firmware_Name.ToString + _
                                                        m_Scale.Version.Firmware_Release.ToString + _
                                                        m_Scale.Version.Firmware_SubRelease.ToString + _
                                                        m_Scale.Version.Language.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.PATH_N_R_S_L) = path_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                              m_Scale.Version.Firmware_Release.ToString + _
                                                              m_Scale.Version.Firmware_SubRelease.ToString + _
                                                              m_Scale.Version.Language.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.PATH_N_R_S) = path_setup + m_Scale.Version.Firmware_Name.ToString + _
                                                      m_Scale.Version.Firmware_Release.ToString + _
                                                      m_Scale.Version.Firmware_SubRelease.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.PATH_N_R_S) = path_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                            m_Scale.Version.Firmware_Release.ToString + _
                                                            m_Scale.Version.Firmware_SubRelease.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.PATH_N_R_L) = path_setup + m_Scale.Version.Firmware_Name.ToString + _
                                                      m_Scale.Version.Firmware_Release.ToString + _
                                                      m_Scale.Version.Language.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.PATH_N_R_L) = path_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                            m_Scale.Version.Firmware_Release.ToString + _
                                                            m_Scale.Version.Language.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.PATH_N_R) = path_setup + m_Scale.Version.Firmware_Name.ToString + _
                                                      m_Scale.Version.Firmware_Release.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.PATH_N_R) = path_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                            m_Scale.Version.Firmware_Release.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.PATH_N_L) = path_setup + m_Scale.Version.Firmware_Name.ToString + _
                                                      m_Scale.Version.Language.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.PATH_N_L) = path_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                            m_Scale.Version.Language.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.PATH_N) = path_setup + m_Scale.Version.Firmware_Name.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.PATH_N) = path_setup + m_Scale.LinkedInstrument(False).Trim + ".XML"
        End If
        '--non fw dependent setups
        search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_S_B_L) = path_setup_fwnameonly + m_Scale.Version.Firmware_Name.ToString + _
                                                        m_Scale.Version.Firmware_Release.ToString + _
                                                        m_Scale.Version.Firmware_SubRelease.ToString + _
                                                        m_Scale.Version.Firmware_BugRelease.ToString + _
                                                        m_Scale.Version.Language.ToString + ".XML"
        ' The second group repeats the same eight patterns inside a folder: the firmware-name
        ' subfolder for the scale, the instrument folder for the instrument.
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_S_B_L) = path_inst_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                              m_Scale.Version.Firmware_Release.ToString + _
                                                              m_Scale.Version.Firmware_SubRelease.ToString + _
                                                              m_Scale.Version.Firmware_BugRelease.ToString + _
                                                              m_Scale.Version.Language.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_S_B) = path_setup_fwnameonly + m_Scale.Version.Firmware_Name.ToString + _
                                                        m_Scale.Version.Firmware_Release.ToString + _
                                                        m_Scale.Version.Firmware_SubRelease.ToString + _
                                                        m_Scale.Version.Firmware_BugRelease.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_S_B) = path_inst_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                              m_Scale.Version.Firmware_Release.ToString + _
                                                              m_Scale.Version.Firmware_SubRelease.ToString + _
                                                              m_Scale.Version.Firmware_BugRelease.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_S_L) = path_setup_fwnameonly + m_Scale.Version.Firmware_Name.ToString + _
                                                        m_Scale.Version.Firmware_Release.ToString + _
                                                        m_Scale.Version.Firmware_SubRelease.ToString + _
                                                        m_Scale.Version.Language.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_S_L) = path_inst_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                              m_Scale.Version.Firmware_Release.ToString + _
                                                              m_Scale.Version.Firmware_SubRelease.ToString + _
                                                              m_Scale.Version.Language.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_S) = path_setup_fwnameonly + m_Scale.Version.Firmware_Name.ToString + _
                                                      m_Scale.Version.Firmware_Release.ToString + _
                                                      m_Scale.Version.Firmware_SubRelease.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_S) = path_inst_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                            m_Scale.Version.Firmware_Release.ToString + _
                                                            m_Scale.Version.Firmware_SubRelease.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_L) = path_setup_fwnameonly + m_Scale.Version.Firmware_Name.ToString + _
                                                      m_Scale.Version.Firmware_Release.ToString + _
                                                      m_Scale.Version.Language.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.INST_PATH_N_R_L) = path_inst_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                            m_Scale.Version.Firmware_Release.ToString + _
                                                            m_Scale.Version.Language.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.INST_PATH_N_R) = path_setup_fwnameonly + m_Scale.Version.Firmware_Name.ToString + _
                                                      m_Scale.Version.Firmware_Release.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.INST_PATH_N_R) = path_inst_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                            m_Scale.Version.Firmware_Release.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.INST_PATH_N_L) = path_setup_fwnameonly + m_Scale.Version.Firmware_Name.ToString + _
                                                      m_Scale.Version.Language.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.INST_PATH_N_L) = path_inst_setup + m_Scale.LinkedInstrument(False).Trim + _
                                                            m_Scale.Version.Language.ToString + ".XML"
        End If
        search_paths(XML_SEARCH_PATHS.INST_PATH_N) = path_setup_fwnameonly + m_Scale.Version.Firmware_Name.ToString + ".XML"
        If path_inst_setup <> "" Then
            inst_search_paths(XML_SEARCH_PATHS.INST_PATH_N) = path_inst_setup + m_Scale.LinkedInstrument(False).Trim + ".XML"
        End If

        ' Drivers that updates, imports and downloads write end in .xml: where no .XML name exists, its .xml form is read.
        For i = 0 To XML_SEARCH_PATHS.NUM_SEARCH - 1
            If search_paths(i) <> "" AndAlso Not IO.File.Exists(search_paths(i)) Then search_paths(i) = IO.Path.ChangeExtension(search_paths(i), ".xml")
            If inst_search_paths(i) <> "" AndAlso Not IO.File.Exists(inst_search_paths(i)) Then inst_search_paths(i) = IO.Path.ChangeExtension(inst_search_paths(i), ".xml")
        Next i
        ' When no candidate exists the loop ends with i equal to 16, which the following bound
        ' test rules out before indexing.
        For i = 0 To XML_SEARCH_PATHS.NUM_SEARCH - 1
            If IO.File.Exists(search_paths(i)) Then
                Exit For
            End If
        Next i
        ' Scale candidates win over instrument candidates even when an instrument file is more
        ' specific.
        If i <= XML_SEARCH_PATHS.NUM_SEARCH - 1 AndAlso IO.File.Exists(search_paths(i)) Then
            Return search_paths(i)
        Else
            If path_inst_setup <> "" Then
                'check instruments setup path
                For i = 0 To XML_SEARCH_PATHS.NUM_SEARCH - 1
                    If IO.File.Exists(inst_search_paths(i)) Then
                        Exit For
                    End If
                Next i
                If i <= XML_SEARCH_PATHS.NUM_SEARCH - 1 Then
                    If IO.File.Exists(inst_search_paths(i)) Then
                        Return inst_search_paths(i)
                    End If
                End If
            End If
            ' An empty result makes LoadElement and Update fail, since no definition can be
            ' loaded.
            Return ""
        End If
    End Function
    Public Function LoadElement() As Boolean
        ' Needs both a non-empty setup text and a definition file; the result is True only when
        ' the definition produced at least one element.
        If Value.Length > 0 Then
            Dim str As String = XmlSetupFile()
            If str <> "" Then
                m_Elements = New SetupElements
                ' The shared flat string is set before LoadFile runs, so it is in place while the
                ' new elements are loaded from the definition.
                SetupElement.SetupString = MotFrameFilter(m_Value)
                m_Elements.LoadFile(str, m_Scale)
                If m_Elements.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Writes element values back into m_Value and keeps the record layout of the current
    ''' m_Value. It first patches a flat hex copy, then slices it back into the original
    ''' records. It returns False when m_Value is empty, when nothing changed and force_write
    ''' is off, or when its records do not parse (m_Value is then kept).
    ''' </summary>
    Public Function SaveElement(Optional ByVal force_write As Boolean = True) As Boolean
        Dim cou As Integer
        Dim myE As SetupElement
        Dim startb As Integer, lena As Integer, totval As String
        Dim tmps As String
        Dim tmpr As String
        Dim n_element As Integer = 0

        If m_Value.Length > 0 Then

            'make full setup string - translation from flash + ram format
            If m_Elements Is Nothing OrElse m_Elements.Changed OrElse force_write Then

                Dim str As String = ""
                Dim cou2 As Integer
                str = MotFrameFilter(m_Value)
                If Not m_Elements Is Nothing Then
                    cou2 = m_Elements.Count

                    For Each myE In m_Elements

                        n_element += 1
                        ' Percent of elements handled so far; with 40 elements the 10th raises
                        ' "25%".
                        RaiseEvent OnProgress((CInt((n_element * 100) / cou2)).ToString + "%")


                        ' BIT elements are always written back, even when read-only and
                        ' force_write is off, because several of them share one byte.
                        If myE.CanWrite OrElse force_write OrElse myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "BIT" Then
                            ' Location and Dimension are byte counts and each byte is two hex
                            ' characters; a zero dimension is handled as one byte.
                            startb = myE.Location * 2
                            lena = myE.Dimension * 2
                            If lena = 0 Then lena = 2
                            Try
                                ' A value is spliced in only when it differs and keeps the same
                                ' width, so the length of the flat string, and every later offset,
                                ' never changes. Any failure for one element skips just that
                                ' element.
                                tmps = str.Substring(startb, lena)
                                tmpr = myE.ValueString(tmps, "")
                                totval = myE.Union
                                If String.Compare(tmps, tmpr) AndAlso tmpr.Length = tmps.Length Then
                                    str = str.Substring(0, startb) + tmpr + str.Substring(startb + lena)
                                End If

                            Catch ex As Exception

                            End Try
                        End If
                        ' Every element's change flag is cleared, whether or not its bytes were
                        ' written.
                        myE.ChangeReset()

                    Next
                End If

                Dim ii As Integer = 0
                Dim totstr As String = ""

                Dim str2 As String
                Try
                    While ii < m_Value.Length

                        cou = ii
                        ' Scans to the CRLF that ends the current record; ii then points at that
                        ' CRLF.
                        While m_Value.Substring(ii, 2) <> vbCrLf
                            ii += 1
                        End While
                        ' Characters 4 to 9 of a record hold its 24-bit hex address; doubling
                        ' gives the offset into the flat hex string.
                        Dim staddr As String = m_Value.Substring(cou + 4, 6)
                        Dim st As Integer = CInt("&H" & staddr) * 2
                        ' Keeps the 10-character head ("S2", byte count, address) and takes the
                        ' new data from the flat string. Record length minus 12 (head plus two
                        ' checksum characters) is the data width: a 20-character record at address
                        ' 0x10 takes 8 hex characters from offset 32.
                        str2 = m_Value.Substring(cou, 10) + str.Substring(st, ii - cou - 12)
                        ' The checksum is recomputed over everything after the "S2" type, so
                        ' changed data yields a valid record.
                        str2 += motorola_checksum(str2.Substring(2)) + vbCrLf
                        totstr += str2
                        ii += 2
                    End While
                Catch ex As Exception
                    ' Any parsing failure, such as a last record without CRLF, keeps m_Value as
                    ' it was and returns False.
                    Return False
                End Try
                ' The records are rebuilt with the same addresses and lengths as before;
                ' MotFrameFilter's output starts at the first record's address, so the offsets
                ' line up when that address is 0, as MakeMot produces.
                m_Value = totstr
                Return True
            Else
                Return False
            End If

        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reads the setup from the instrument over the given port. Only the RAM areas listed by the
    ''' loaded elements are requested; without elements or intervals the command gets Nothing for
    ''' them.
    ''' </summary>
    Public Function Read(ByVal m_Serial As Dallaza.Communication.SerialPort) As Boolean
        Dim ret_str As String
        Dim result As Boolean
        Dim ram_int As Dallaza.Instruments.CommCommandReadSetup.RAMINTERVAL()

        If Not IsNothing(m_Elements) Then
            ' The element interval type is copied field by field into the command's own interval
            ' type, as the two types differ.
            Dim ram_int_tmp As SetupElements.RAMINTERVAL() = m_Elements.GetRamIntervals()

            If Not IsNothing(ram_int_tmp) AndAlso ram_int_tmp.Length > 0 Then
                ReDim ram_int(ram_int_tmp.Length - 1)
                For i As Integer = 0 To ram_int_tmp.Length - 1
                    ram_int(i).FromAdd = ram_int_tmp(i).FromAdd
                    ram_int(i).ToAdd = ram_int_tmp(i).ToAdd
                Next
            End If
        End If

        ReadCommand = New Dallaza.Instruments.CommCommandReadSetup(m_Serial, ram_int)

        ' Baud probing is turned off for firmware names starting with "DFWATX", for port 0, and
        ' when the serial port has a locked baud rate.
        If Mid(Me.Scale.Version.Firmware_Name, 1, 6) = "DFWATX" OrElse m_Serial.Port = 0 OrElse m_Serial.Port232.LockBaudRate Then
            ReadCommand.Dont_TryBaud = True
        End If
        ReadCommand.Start()
        ' Start runs the command to completion here; a zero error number marks success.
        If ReadCommand.LastException.Number = 0 Then
            ret_str = ReadCommand.Response.ToString
            ' Goes through the Value property, so the text is replaced only when it differs.
            Value = ret_str
            result = True
        Else
            ret_str = ""
            result = False
        End If
        ' Stored whatever the outcome, so LastException always reflects the latest Read.
        mLastException = ReadCommand.LastException.Number
        Return result
    End Function
    ''' <summary>
    ''' Sends m_Value as it stands; callers that edited elements need SaveElement or MakeMot first
    ''' so the records hold the new values.
    ''' </summary>
    Public Function Write(ByVal m_Serial As Dallaza.Communication.SerialPort) As Boolean

        WriteCommand = New Dallaza.Instruments.CommCommandWriteSetup(m_Serial, m_Value)

        ' Same baud-probing rule as Read.
        If Mid(Me.Scale.Version.Firmware_Name, 1, 6) = "DFWATX" OrElse m_Serial.Port = 0 OrElse m_Serial.Port232.LockBaudRate Then
            WriteCommand.Dont_TryBaud = True
        End If
        WriteCommand.Start()

        If WriteCommand.LastException.Number = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Shared by both commands. Progress is bytes received times 100 divided by the total, using
    ''' integer division.
    ''' </summary>
    Private Sub TempCommand_GetProgress(ByVal sender As Object, ByVal e As Dallaza.Communication.CommCommandProgressEventArgs) Handles ReadCommand.GetProgress, WriteCommand.GetProgress
        If e.TotLen > 0 Then

            RaiseEvent OnProgress(CStr(e.Buffer.Length * 100 \ e.TotLen) + " %")

        Else
            ' When the command reports no total, 3078 is assumed: 1539 bytes received shows "50
            ' %".
            RaiseEvent OnProgress(CStr(e.Buffer.Length * 100 \ SetupLengthWithCS) + " %")
        End If
    End Sub

    ''' <summary>
    ''' Rich-text content of this item is the setup notes.
    ''' </summary>
    Public Overrides Property RtfData() As String
        Get
            Return m_Notes
        End Get
        Set(ByVal value As String)
            m_Notes = value
        End Set
    End Property
    ''' <summary>
    ''' Setups show no list of their own and cannot have children added.
    ''' </summary>
    Public Overrides ReadOnly Property ListData() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanAdd() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A name ending in "XML" in any case goes to ImportXml; any other existing file is read as
    ''' S-record text. True means the file existed and was passed to an importer.
    ''' </summary>
    Public Function Import(ByVal Path_File As String, Optional ByVal codepage As Integer = 0, Optional ByRef partial_import As Boolean = False) As Boolean
        Dim m_FileSetup As New System.IO.FileInfo(Path_File)
        Dim str As String
        If m_FileSetup.Exists Then
            If UCase(Right(Path_File, 3)) = "XML" Then
                ImportXml(Path_File, codepage, partial_import)
            Else
                Dim m_Reader As System.IO.StreamReader = m_FileSetup.OpenText()
                str = m_Reader.ReadToEnd()
                m_Reader.Close()
                ImportMot(str)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies the data of an S-record text into the current setup, keeping the current record
    ''' layout. Pass one loads every valid input record into a byte image; pass two rewrites each
    ''' current record with the image bytes at its addresses.
    ''' </summary>
    Public Sub ImportMot(ByVal val As String)
        Dim SetupReader As New System.IO.StringReader(val)
        Dim line As String

        'recover setup in ascii format
        Dim mot_setup(1048575) As Byte
        Dim i As Integer
        Dim num_bytes, address As Integer
        Dim data As String
        Dim mot_address As Integer
        Dim m_Name As String

        Dim j As Integer
        Dim nbyte As Byte


        While True
            line = SetupReader.ReadLine()
            ' ReadLine returns Nothing at the end, and Nothing equals "" in this comparison, so
            ' reading stops at the end or at the first blank line.
            If line = "" Then Exit While

            data = ""
            If ExtractMotRecord(line, num_bytes, address, data) Then
                ' The S2 byte count includes three address bytes and one checksum byte, so four
                ' less is the number of data bytes.
                i = num_bytes - 4
                mot_address = address
                For j = 0 To i - 1
                    ' A pair that does not parse as hex leaves that image byte as it was; the
                    ' address still advances so later bytes keep their place.
                    If Byte.TryParse(data.Substring(j * 2, 2), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.CurrentCulture.NumberFormat, nbyte) Then
                        mot_setup(mot_address) = nbyte
                    End If
                    mot_address += 1
                Next
            End If
        End While
        SetupReader.Close()

        'translate mot setup to setup file for ram_update - change m_value
        SetupReader = New System.IO.StringReader(m_Value)
        Dim newsetup As String = ""
        Dim address0a As Integer
        While True
            line = SetupReader.ReadLine()
            If line = "" Then Exit While
            address0a = 0
            data = ""

            If ExtractMotRecord(line, num_bytes, address0a, data) Then
                ' This local shadows the Name field, so building records here leaves the setup's
                ' name untouched. It starts with the current record's 10-character head.
                m_Name = line.Substring(0, 10)
                Dim k As Integer
                Dim adcount As Integer = address0a
                For k = 0 To num_bytes - 4 - 1
                    ' Hex drops leading zeros, so single digits are padded to two, as in "A"
                    ' becoming "0A".
                    Dim tmp As String = Hex(mot_setup(adcount))
                    While tmp.Length < 2
                        tmp = "0" + tmp
                    End While
                    m_Name += tmp
                    adcount += 1
                Next
                ' The checksum covers the head and the new data; input bytes at addresses that no
                ' current record covers are dropped.
                m_Name += MotChecksum(m_Name) + vbCrLf
                newsetup += m_Name
            End If
        End While
        ' If the current setup had no valid records the result is empty and m_Value is kept.
        If newsetup.Length > 0 Then m_Value = newsetup
    End Sub

    ''' <summary>
    ''' A name ending in "XML" writes XML, either as element defaults or as values; anything else
    ''' writes the raw records to a .mot file.
    ''' </summary>
    Public Function Export(ByVal Path_File As String, Optional ByVal codepage As Integer = 0, _
                           Optional ByVal default_value As Boolean = False, Optional ByVal only_selected As Boolean = False) As Boolean

        If UCase(Right(Path_File, 3)) = "XML" Then
            If default_value Then
                ExportXmlDefaultValue(Path_File, codepage)
            Else
                ExportXml(Path_File, codepage, only_selected)
            End If
            Return True
        Else
            ' ".mot" is appended unless the name already ends in "MOT" in any case.
            If UCase(Right(Path_File, 3)) <> "MOT" Then Path_File = Path_File + ".mot"
            Dim m_File As New System.IO.FileInfo(Path_File)
            Try
                ' A failed delete is ignored; CreateText then overwrites the file anyway.
                m_File.Delete()
            Catch ex As Exception
                'impossible delete
            End Try
            Dim m_Writer As System.IO.StreamWriter = m_File.CreateText()
            ' With no setup text an empty file is still created and False is returned.
            If Not m_Value Is Nothing Then
                m_Writer.Write(m_Value)
                m_Writer.Close()
                Return True
            Else
                m_Writer.Close()
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds a new tree node on each access, tagged with this object.
    ''' </summary>
    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Return New TreeNode With {.Text = m_Name, _
                                    .Tag = Me, _
                                    .ImageIndex = 3, _
                                    .SelectedImageIndex = 3}
        End Get
    End Property
    ''' <summary>
    ''' Forwards element progress messages unchanged to listeners of this setup.
    ''' </summary>
    Private Sub m_Elements_OnProgress(ByVal Message As String) Handles m_Elements.OnProgress
        RaiseEvent OnProgress(Message)
    End Sub

    ''' <summary>
    ''' The library checksum is formatted as hex and padded to two digits.
    ''' </summary>
    Private Function motorola_checksum(ByVal str As String) As String
        Dim check As String
        check = Hex(Dallaza.Instruments.CheckSumMot.Calculate(str))
        If check.Length < 2 Then
            check = "0" + check
        End If
        Return check
    End Function


    ' ********************************************************************
    'setup filters to produce full setup (ram+flash) string from a flash device
    'not to be used with charz setups
    ' ********************************************************************
    'input = full setup mot string
    'output = full setup ascii string (hex), filtered by description lines
    Public Function MotFrameFilter(ByVal value As String) As String
        ' Converts S-record text into one hex string of the setup bytes in address order. A gap
        ' between records is filled with "00" per missing byte; a record that starts before the
        ' end of the data so far cuts the string back to its address before its data is added. Any
        ' parsing failure, such as a last record without CRLF, returns "".
        Dim count As Integer = 0
        Dim tmpcount As Integer

        Dim str As String = value
        Dim rstr As String
        Dim [cstr] As String = ""
        Dim adds As String
        Dim addi As Integer
        Dim last_add As Integer = -1

        Try
            While count < value.Length
                Dim str_add As String = ""
                rstr = ""
                tmpcount = count


                ' The address is read from characters 4 to 9; the byte count and record type are
                ' not checked here.
                adds = str.Substring(tmpcount + 4, 6)

                addi = CInt("&H" + adds)


                'determine starting address difference from last frame
                If last_add < 0 Then
                    ' The first record sets the base address and adds no padding, so the result
                    ' begins at that record's address.
                    last_add = addi
                    GoTo handle_frame
                End If
                'address difference - insert "0" 
                If addi > last_add Then
                    ' Example: data so far ends at 0x20 and the next record starts at 0x40, so
                    ' 0x20 missing bytes become 64 "0" characters.
                    str_add = New String("0", (addi - last_add) * 2)
                    last_add = addi
                    GoTo handle_frame
                ElseIf addi < last_add Then
                    'probably line overwriiten
                    Dim sh As Integer
                    sh = last_add - addi
                    ' Example: data so far ends at 0x40 and the record starts at 0x30, so 16 bytes
                    ' (32 characters) are cut and the record's data replaces them.
                    [cstr] = [cstr].Substring(0, [cstr].Length - (sh * 2))
                    last_add -= sh
                    GoTo handle_frame
                Else
                    GoTo handle_frame
                End If


handle_frame:

                'search for next line start address
                While str.Substring(count, 2) <> vbCrLf 'note: may fail
                    ' Moves count to the CRLF that ends the record.
                    count += 1

                End While
                ' Data runs from character 10 to before the two checksum characters; last_add then
                ' advances by its byte count, as the next expected address.
                rstr = str.Substring(tmpcount + 10, count - tmpcount - 12)
                'determine last 16 bit of final address
                last_add += rstr.Length \ 2
                count += 2

                [cstr] += str_add + rstr
            End While

        Catch ex As Exception
            [cstr] = ""
        End Try
        Return [cstr]
    End Function

    ''' <summary>
    ''' Computes an S-record checksum for a line given without its checksum: the bytes after the
    ''' two-character type are summed modulo 256 and the sum is complemented.
    ''' </summary>
    Public Function MotChecksum(ByVal line As String) As String
        Dim cs As Integer

        Dim in_str As String = ""
        Dim in_byte As Integer
        Dim count As Integer
        cs = 0
        ' Starts at index 2 to skip the "S2" type; the last pair read is the line's last two
        ' characters.
        For count = 2 To line.Length - 2 Step 2
            in_str = line.Substring(count, 2)
            in_byte = CInt("&H" + in_str)
            cs += in_byte
            cs = cs Mod 256
        Next
        'calculate bytes complemented
        cs = (255 - cs)

        ' Example: "S2050000100A" sums 05+00+00+10+0A = 0x1F, and 255 - 31 = 224 gives "E0". Hex
        ' output is upper case.
        MotChecksum = Hex(cs)
        While MotChecksum.Length < 2
            MotChecksum = "0" + MotChecksum
        End While
        Return MotChecksum
    End Function

    ''' <summary>
    ''' Builds one S2 record with CRLF. Example: address 0x20 and data "AABB" give
    ''' "S206000020AABB74" plus CRLF.
    ''' </summary>
    Public Function MakeMotLine(ByVal address As Integer, ByVal linedata As String) As String
        MakeMotLine = "S2"

        Dim ad As String
        ad = Hex(address)
        While ad.Length < 6
            ad = "0" + ad
        End While


        Dim numb As String
        ' The byte count covers the data bytes plus three address bytes and one checksum byte: 2
        ' data bytes give 06.
        numb = Hex(linedata.Length \ 2 + 4)
        While numb.Length < 2
            numb = "0" + numb
        End While

        ' The address is padded to six hex digits, the width of an S2 address.
        MakeMotLine += numb + ad
        MakeMotLine += linedata

        'calculate and write check sum
        MakeMotLine += MotChecksum(MakeMotLine)
        'append newline
        MakeMotLine += vbCrLf

        Return MakeMotLine

    End Function

    ''' <summary>
    ''' Checks and splits one S2 record: numbytes gets the byte count, address the 24-bit address
    ''' and data the data hex. It returns False for any other record type or any length, count,
    ''' checksum or address error; the ByRef values may be partly set even then.
    ''' </summary>
    Public Function ExtractMotRecord(ByVal record As String, ByRef numbytes As Integer, ByRef address As Integer, ByRef data As String) As Boolean
        Dim cs As String
        Dim csread As String
        ExtractMotRecord = False

        ' Fourteen characters is the shortest S2 record with one data byte: type 2, count 2,
        ' address 6, data 2, checksum 2.
        If record.Length < 14 Then Exit Function

        ' The type check ignores case, but the count must parse as hex and be positive.
        If record.Substring(0, 2).ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "S2" OrElse _
            Not Integer.TryParse(record.Substring(2, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.CurrentCulture.NumberFormat, numbytes) OrElse _
            numbytes <= 0 Then Exit Function

        'check checksum
        If record.Length <> 2 * numbytes + 4 Then Exit Function
        ' Total length must match the count exactly. The checksum comparison is case-sensitive, so
        ' a record must carry its checksum in upper-case hex to pass.
        cs = MotChecksum(record.Substring(0, record.Length - 2))
        csread = record.Substring(record.Length - 2, 2)
        If cs <> csread Then Exit Function

        'determine address
        If Not Integer.TryParse(record.Substring(4, 6), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.CurrentCulture.NumberFormat, address) Then Exit Function

        ' Counts below 5 never reach here, as their length would be under 14, so at least one data
        ' byte is returned.
        data = record.Substring(10, (numbytes - 4) * 2)
        ExtractMotRecord = True
    End Function

    ''' <summary>
    ''' Reloads element values from the current setup text. With set_oiml_elems_only only the OIML
    ''' subset is refreshed; with set_not_selected_elems_only alone, selected elements are left as
    ''' they are.
    ''' </summary>
    Public Sub UpdateElements(Optional ByVal set_oiml_elems_only As Boolean = False, _
                              Optional ByVal add_write_setup As Integer = 0, _
                              Optional ByVal set_not_selected_elems_only As Boolean = False)
        Dim setupstr As String
        Dim e As SetupElement

        ' The flat string is built once and reassigned before each element reads it.
        setupstr = MotFrameFilter(Value)
        For Each e In Elements
            ' AndAlso binds tighter than OrElse, so this is true when the OIML flag is set, or
            ' when the not-selected flag is set and the element is selected. The latter case skips
            ' the element.
            If set_oiml_elems_only OrElse set_not_selected_elems_only AndAlso e.IsSelected Then
                If Not set_oiml_elems_only Then
                    Continue For
                End If
                'oiml filter
                'Default Flash Area
                ' Beforeflash Area + setup is writeable = state as option
                If Not ((e.AreaLocation = SetupElements.SETUP_AREA_LOCATION.SETUP_FLASH AndAlso e.Location < add_write_setup AndAlso e.Oiml = SetupElement.OIML_STATE.OIML_DEFAULT) _
                    Or e.Oiml = SetupElement.OIML_STATE.OIML_TRUE) Then
                    Continue For
                End If
            End If
            ' Loading stays True only while GetValue runs and is cleared before the next element.
            e.Loading = True
            SetupElement.SetupString = setupstr
            e.GetValue()
            If Not IsNothing(e.SetupField) Then
                ' The element's setup field, if any, is linked back to this element after its
                ' value is reloaded.
                e.SetupField.Element = e
            End If
            e.Loading = False
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds m_Value from a flat hex string. The first flash_area_size bytes become records from
    ''' address 0; the rest is split over the RAM intervals in order. m_Elements must be loaded, and
    ''' the flat string is also stored in the shared SetupElement.SetupString.
    ''' </summary>
    Public Sub MakeMot(ByVal strsetup As String, ByVal flash_area_size As Integer)
        SetupElement.SetupString = strsetup
        Dim totlen As Integer = 0

        Dim newstr As String = ""
        Dim setupstr As String = SetupElement.SetupString
        Dim setupstr_flash As String

        Dim resset As String()

        ' A flash part shorter than the flash area is padded with "0" characters, so flash records
        ' always cover the whole area.
        If setupstr.Length >= flash_area_size * 2 Then
            setupstr_flash = setupstr.Substring(0, flash_area_size * 2)
        Else
            setupstr_flash = setupstr
        End If

        'normalize string length
        If setupstr_flash.Length < flash_area_size * 2 Then
            Dim len_add As Integer = flash_area_size * 2 - setupstr_flash.Length
            Dim add_str As String = New String("0", len_add)
            setupstr_flash += add_str
        End If

        'ram intervals setup
        If Not m_Elements.GetRamIntervals Is Nothing AndAlso m_Elements.GetRamIntervals.Length > 0 AndAlso _
            setupstr.Length > flash_area_size * 2 Then
            'setup in ram
            Dim setupstr_ram As String = setupstr.Substring(flash_area_size * 2)

            Dim i As Integer
            For i = 0 To m_Elements.GetRamIntervals.Length - 1
                Dim ramlen As Integer
                ' Interval ends are inclusive: 0x100 to 0x101 is 2 bytes. A zero result is raised
                ' to 1.
                ramlen = m_Elements.GetRamIntervals(i).ToAdd - m_Elements.GetRamIntervals(i).FromAdd + 1
                If ramlen = 0 Then ramlen = 1

                ReDim Preserve resset(i)
                ' The last interval may get fewer bytes than its length, and intervals beyond the
                ' data get "".
                If setupstr_ram.Length >= ramlen * 2 Then
                    resset(i) = setupstr_ram.Substring(0, ramlen * 2)
                    setupstr_ram = setupstr_ram.Substring(ramlen * 2)
                Else
                    resset(i) = setupstr_ram
                    setupstr_ram = ""
                End If
            Next
        End If


        'create flash setup
        newstr = MakeContiguousMot(totlen, setupstr_flash)
        ' resset stays Nothing when there are no intervals or no data past the flash area, and
        ' then only flash records are made.
        If Not resset Is Nothing Then
            'create ram intervals setup
            For i As Integer = 0 To resset.Length - 1
                ' Example: flash size 4, interval 0x100 to 0x101 and input "11223344AABB" give one
                ' record "11223344" at 0 and one record "AABB" at 0x100.
                newstr += MakeContiguousMot(m_Elements.GetRamIntervals(i).FromAdd, resset(i))
            Next
        End If
        m_Value = newstr

    End Sub

    ''' <summary>
    ''' Splits a hex string into records of at most 32 data bytes (64 hex characters) starting at
    ''' firstadd. An empty string gives "".
    ''' </summary>
    Private Function MakeContiguousMot(ByVal firstadd As Integer, ByVal setupline As String) As String
        Dim cou As Integer = firstadd
        Dim line As String
        MakeContiguousMot = ""

        While setupline.Length > 0
            If setupline.Length > 64 Then
                line = setupline.Substring(0, 64)
                MakeContiguousMot += MakeMotLine(cou, line)
                ' Addresses advance by 32 per full record: 80 hex characters from 0 give a 32-byte
                ' record at 0 and an 8-byte record at 0x20.
                cou += 32
                setupline = setupline.Substring(64)
            Else
                MakeContiguousMot += MakeMotLine(cou, setupline)
                setupline = ""
            End If
        End While
    End Function

    Public Overrides ReadOnly Property VName() As String
        Get
            Return Name
        End Get
    End Property
#End Region
#Region "xml import/export"

    ''' <summary>
    ''' Makes repeated node names unique: the first use of a name is returned as it is and recorded
    ''' with count 0, and each later use gets "_" plus the next count. "A", "A", "A" become "A",
    ''' "A_1", "A_2". The arrays start as Nothing and grow by one slot per new name.
    ''' </summary>
    Public Shared Function ElaboarteWords(ByVal newword As String, ByRef word() As String, _
                                          ByRef repword() As Integer, ByRef repwordindex As Integer) As String
        Dim found As Boolean = False
        Dim i As Integer

        ' On a match, Exit For leaves i on the matching slot, used below to bump its count.
        For i = 0 To repwordindex - 1
            If newword = word(i) Then
                found = True
                Exit For
            End If
        Next

        ElaboarteWords = ""
        If found Then
            repword(i) += 1
            ElaboarteWords += newword + "_" + repword(i).ToString
        Else
            ReDim Preserve word(repwordindex)
            word(repwordindex) = newword
            ReDim Preserve repword(repwordindex)
            repword(repwordindex) = 0
            repwordindex += 1
            ElaboarteWords += newword
        End If

    End Function

    ''' <summary>
    ''' Returns the DefaultValue of an element with the same XmlElementID whose last category
    ''' repetition, written "position/total", has a position above 1 and a total of rep - 1. With
    ''' several matches the last one wins.
    ''' </summary>
    Private Function SearchSameNode(ByVal search_elem As SetupElement, ByVal rep As Integer, ByRef found As Boolean) As String
        Dim el As SetupElement
        SearchSameNode = ""
        found = False

        For Each el In m_Elements
            If el.XmlElementID = search_elem.XmlElementID Then
                'it's the same node
                'reconstruct the relative position into the current category
                Dim categ_str As String() = el.CategoryRepetitions.Split("\")
                ' Example: "Main\2/3" gives position 2 and total 3, which matches when rep is 4.
                If categ_str.Length > 1 Then
                    Dim nth_categ As String() = categ_str(categ_str.Length - 1).Split("/")
                    Dim current_pos, tot_rep As Integer
                    If nth_categ.Length = 2 AndAlso Integer.TryParse(nth_categ(0), current_pos) AndAlso Integer.TryParse(nth_categ(1), tot_rep) Then
                        If current_pos > 1 AndAlso tot_rep = rep - 1 Then
                            SearchSameNode = el.DefaultValue
                            found = True
                        End If
                    End If
                End If
            End If
        Next
    End Function


    ''' <summary>
    ''' Writes each element's current value into a DEFAULT child of its node in the definition
    ''' document and saves that document to filename. Values of repeated elements are joined: commas
    ''' inside one array, semicolons across repeated categories.
    ''' </summary>
    Public Sub ExportXmlDefaultValue(ByVal filename As String, Optional ByVal codepage As Integer = 0)
        Dim myE As SetupElement
        Dim rep As Integer = 0 ' local repetitions
        Dim xml_elem_id As Integer
        xml_elem_id = -1

        Dim def_val As String = ""

        For Each myE In m_Elements

            Dim rep_str As Boolean = False

            ' rep counts positions within an array: consecutive elements with the same
            ' XmlElementID and Number above 1 give 0, 1, 2 while rep + 1 stays below Number.
            If myE.XmlElementID = xml_elem_id AndAlso myE.Number > 1 AndAlso rep + 1 < myE.Number Then
                rep += 1
            Else
                rep = 0
            End If
            If rep = 0 Then
                ' At the start of an array inside a repeated category, the value collected for the
                ' matching repetition is looked up, so this one's values are joined after it.
                Dim categ_str As String() = myE.CategoryRepetitions.Split("\")
                If categ_str.Length > 1 Then
                    Dim nth_categ As String() = categ_str(categ_str.Length - 1).Split("/")
                    Dim current_pos, tot_rep As Integer
                    If nth_categ.Length = 2 AndAlso Integer.TryParse(nth_categ(0), current_pos) AndAlso Integer.TryParse(nth_categ(1), tot_rep) Then
                        If current_pos > 1 AndAlso tot_rep > 1 Then
                            Dim rep_value As String = SearchSameNode(myE, tot_rep, rep_str)
                            If rep_str Then
                                def_val = rep_value
                            End If
                        End If
                    End If
                End If
            End If

            xml_elem_id = myE.XmlElementID

            Dim str As String = myE.Value


            ' RAM elements that are neither readable nor writable, and not BIT, export an empty
            ' value.
            If myE.AreaLocation = SetupElements.SETUP_AREA_LOCATION.SETUP_RAM AndAlso Not myE.CanRead AndAlso Not myE.CanWrite AndAlso myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) <> "BIT" Then
                'Xml option rigurdant addresses or other parameters not readable and not writeable
                str = ""
            Else
                If str Is Nothing Then
                    If myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "CHAR" OrElse myE.Type = "" Then
                        str = ""
                    Else
                        str = "0"
                    End If
                End If
            End If
            ' Non-text values use "." as decimal separator, so "1,5" is written as "1.5".
            If myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) <> "CHAR" Then
                str = str.Replace(",", ".")
            End If


            ' Each element gets the list built so far: an array of three values "a", "b", "c"
            ' yields "a", then "a,b", then "a,b,c".
            If rep > 0 Then
                def_val += "," + str
                myE.DefaultValue = def_val
            Else
                If rep_str Then
                    ' Repeated categories join with ";", so a repetition lookup of "a,b" and a new
                    ' value "c" give "a,b;c".
                    def_val += ";" + str
                    myE.DefaultValue = def_val
                Else
                    myE.DefaultValue = str
                    def_val = str
                End If
            End If


            Dim n As Xml.XmlLinkedNode = Nothing
            Dim esist As Boolean = False
            ' Reuses an existing DEFAULT child so repeated exports overwrite it instead of adding
            ' another.
            For Each n In myE.ElementXmlNode.ChildNodes
                If n.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "DEFAULT" Then
                    esist = True
                    Exit For
                End If
            Next
            If Not esist Then
                Dim itm As Xml.XmlNode = m_Elements.XmlDoc.CreateElement("DEFAULT")
                ' Non-empty text defaults get xml:space="preserve" so their spaces survive the
                ' save.
                If myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "CHAR" AndAlso myE.DefaultValue <> "" Then
                    Dim satt As Xml.XmlAttribute
                    satt = m_Elements.XmlDoc.CreateAttribute("xml:space")
                    satt.Value = "preserve"
                    itm.Attributes.Append(satt)
                End If
                itm.InnerText = myE.DefaultValue
                myE.ElementXmlNode.AppendChild(itm)
            Else
                If myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "CHAR" AndAlso myE.DefaultValue <> "" Then
                    Dim satt As Xml.XmlAttribute
                    satt = m_Elements.XmlDoc.CreateAttribute("xml:space")
                    satt.Value = "preserve"
                    n.Attributes.Append(satt)
                Else
                    ' Removing all attributes drops a preserve marker left by an earlier text
                    ' value.
                    n.Attributes.RemoveAll()
                End If
                n.InnerText = myE.DefaultValue
            End If
        Next
        ' The definition document itself is saved, so the file keeps the full element definitions
        ' plus the defaults.
        m_Elements.XmlDoc.Save(filename)
    End Sub

    ''' <summary>
    ''' Writes the element values to a new XML file under a SETUP root. Node names follow element
    ''' order through the same renaming that ImportXml repeats. The RELEASE, SCALE and PARTIAL
    ''' attributes let the import check version and completeness.
    ''' </summary>
    Public Sub ExportXml(ByVal filename As String, Optional ByVal codepage As Integer = 0, Optional ByVal only_selected As Boolean = False)

        Dim xmlDoc As New Xml.XmlDocument
        Dim root As Xml.XmlElement = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "SETUP", "")
        Dim word() As String
        Dim rep() As Integer
        Dim rep_indx As Integer = 0

        Dim multi_union As Boolean = False
        Dim old_name As String = ""
        Dim newatt As Xml.XmlAttribute

        newatt = xmlDoc.CreateAttribute("RELEASE")

        ' Each part is prefixed with zeros and cut from the right: version 3.5.12 gives
        ' "v.3.05.12" after the product name, and a major of 12 gives "12".
        Dim versionCode As New System.Version(Application.ProductVersion)
        Dim t1 As New StringBuilder("0")
        Dim t2 As New StringBuilder("00")
        Dim t3 As New StringBuilder("00")
        Dim t4 As New StringBuilder("00")
        t1.Append(versionCode.Major.ToString)
        t2.Append(versionCode.Minor.ToString)
        t3.Append(versionCode.Build.ToString)
        t4.Append(versionCode.Revision.ToString)

        Dim soft_ver As String = Dallaza.Product.ProductName + " v." + CStr(IIf(versionCode.Major < 10, Right(t1.ToString, 1), Right(t1.ToString, 2))) + "." + Right(t2.ToString, 2) + "." + Right(t3.ToString, 2)
        newatt.Value = soft_ver
        root.Attributes.Append(newatt)

        newatt = xmlDoc.CreateAttribute("SCALE")

        ' Firmware name, a space, release, a dot and subrelease; ImportXml builds the same text to
        ' compare versions.
        Dim scale_code_disp As String = m_Scale.Version.Firmware_Name + " " + m_Scale.Version.Firmware_Release + "." + m_Scale.Version.Firmware_SubRelease
        newatt.Value = scale_code_disp
        root.Attributes.Append(newatt)

        ' "true" makes ImportXml ask for confirmation and report the import as partial.
        newatt = xmlDoc.CreateAttribute("PARTIAL")
        If only_selected Then
            newatt.Value = "true"
        Else
            newatt.Value = "false"
        End If
        root.Attributes.Append(newatt)

        Dim m_ni As Integer = -1

        For Each SetupElement As SetupElement In Me.m_Elements

            ' When only selected elements are exported, the others add no node and do not advance
            ' the naming counters.
            If only_selected AndAlso Not SetupElement.IsSelected Then Continue For

            Try
                ' The continuation of a union (same name as the previous element, both unions, not
                ' an array) is skipped, so a union is written once.
                If SetupElement.Name = old_name AndAlso multi_union AndAlso SetupElement.Union AndAlso SetupElement.Number <= 1 Then
                    Continue For
                End If
                ' Characters that cannot appear in XML names are replaced, and empty names become
                ' "anonymous": "Tare (kg)" becomes "Tare_OBkgCB".
                Dim nodeName As String = SetupElement.Name.Trim
                If nodeName = "" Then nodeName = "anonymous"
                nodeName = nodeName.Replace("+", "P")
                nodeName = nodeName.Replace(" ", "_")
                nodeName = nodeName.Replace("/", ":")
                nodeName = nodeName.Replace("(", "OB")
                nodeName = nodeName.Replace(")", "CB")
                ' Array elements get "_N" plus their index; m_ni runs 0 to Number - 1 and goes
                ' back to -1 afterwards, so the next array starts at 0.
                If SetupElement.Number > 1 Then
                    If m_ni < 0 Then m_ni = 0
                    nodeName += "_N" + m_ni.ToString
                End If
                ' Duplicate names get "_1", "_2" and so on, in the order elements are visited.
                nodeName = ElaboarteWords(nodeName, word, rep, rep_indx)
                Dim node As Xml.XmlNode
                node = xmlDoc.CreateNode(Xml.XmlNodeType.Element, nodeName, "")
                Dim str As String = SetupElement.Value
                ' Same empty or zero rules as ExportXmlDefaultValue, so both exports give the same
                ' text for a value.
                If SetupElement.AreaLocation = SetupElements.SETUP_AREA_LOCATION.SETUP_RAM AndAlso Not SetupElement.CanRead AndAlso Not SetupElement.CanWrite AndAlso SetupElement.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) <> "BIT" Then
                    'Xml option rigurdant addresses or other parameters not readable and not writeable
                    str = ""
                Else
                    If str Is Nothing Then
                        If SetupElement.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "CHAR" OrElse SetupElement.Type = "" Then
                            str = ""
                        Else
                            str = "0"
                        End If
                    End If
                End If
                If SetupElement.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) <> "CHAR" Then
                    str = str.Replace(",", ".")
                Else
                    'Add Char space preserve
                    If str <> "" Then
                        Dim satt As Xml.XmlAttribute
                        satt = xmlDoc.CreateAttribute("xml:space")
                        satt.Value = "preserve"
                        node.Attributes.Append(satt)
                    End If
                End If
                Dim att As Xml.XmlAttribute
                att = xmlDoc.CreateAttribute("param")
                att.Value = SetupElement.Description
                node.Attributes.Append(att)

                Dim strdes As String
                Dim loc_val As Integer

                ' A "description" attribute carries the text of the matching listed value;
                ' ImportXml prefers it over the number, which lets a value be matched even if its
                ' code differs.
                If SetupElement.Values IsNot Nothing AndAlso SetupElement.Values.Count > 1 AndAlso Integer.TryParse(str, loc_val) Then
                    For Each dv As SetupValue In SetupElement.Values
                        If dv.Value = str Then
                            strdes = dv.Text
                            Dim att_descr As Xml.XmlAttribute
                            att_descr = xmlDoc.CreateAttribute("description")
                            att_descr.Value = strdes
                            node.Attributes.Append(att_descr)
                            Exit For
                        End If
                    Next
                End If

                ' Limits are stored so ImportXml can flag elements whose range differs in the
                ' target definition.
                If SetupElement.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) <> "CHAR" Then
                    Dim min As Integer
                    Dim max As Long
                    min = CInt(SetupElement.Min)
                    max = CLng(SetupElement.Max)

                    Dim att_min As Xml.XmlAttribute
                    att_min = xmlDoc.CreateAttribute("min")
                    att_min.Value = min.ToString
                    node.Attributes.Append(att_min)
                    Dim att_max As Xml.XmlAttribute
                    att_max = xmlDoc.CreateAttribute("max")
                    att_max.Value = max.ToString
                    node.Attributes.Append(att_max)
                End If

                node.InnerText = str
                root.AppendChild(node)

                ' Advances the array index only after a node is written.
                If SetupElement.Number > 1 Then
                    m_ni += 1
                    If m_ni >= SetupElement.Number Then m_ni = -1
                End If

                ' The union flag and name of this element drive the skip test of the next one.
                multi_union = SetupElement.Union
                old_name = SetupElement.Name
            Catch ex As Exception
                ' Only the message is kept in the exception thrown on.
                Throw New Exception(ex.Message)
            End Try
        Next
        xmlDoc.AppendChild(root)

        ' UTF8Encoding created without arguments writes no byte-order mark.
        Dim myXmlTextWriter As IO.TextWriter = New IO.StreamWriter(filename, False, New System.Text.UTF8Encoding())
        xmlDoc.Save(myXmlTextWriter)
        myXmlTextWriter.Close()

    End Sub

    ''' <summary>
    ''' Scans forward from elem_index, the current element included: True when an element that can
    ''' be read or written is found first, False when an element whose Mask has bit 7 (128) set is
    ''' found first.
    ''' </summary>
    Private Function DataBitsAfter(ByVal elem_index As Integer) As Boolean
        Dim ret_value As Boolean = False

        Dim finished As Boolean = True
        While finished
            Dim nxtelem As SetupElement = Me.m_Elements.Item(elem_index)
            If nxtelem.CanRead OrElse nxtelem.CanWrite Then
                ret_value = True
                finished = False
            ElseIf (nxtelem.Mask And 128) > 0 Then
                finished = False
            End If
            elem_index += 1
        End While
        Return ret_value
    End Function

    ''' <summary>
    ''' Rebuilds the setup from an XML value file. Elements are visited in definition order, node
    ''' names are rebuilt the way ExportXml makes them, and each value is converted to hex and
    ''' appended or merged into a flat string that MakeMot turns into records. Missing nodes are
    ''' zero-filled and reported through NotFoundElements.
    ''' </summary>
    Public Function ImportXml(ByVal filename As String, Optional ByVal codepage As Integer = 0, _
                              Optional ByRef partial_import As Boolean = False, _
                              Optional ByVal configrm_if_different_versions As Boolean = True) As Boolean

        Dim xmlDoc As New Xml.XmlDocument
        Dim rootNode As Xml.XmlNode = Nothing
        Dim myE As SetupElement
        Dim strconf As Integer = -1
        Dim str As String
        Dim newnode As Xml.XmlNode
        Dim val As String
        Dim word() As String
        Dim rep() As Integer
        Dim rep_indx As Integer = 0

        Dim newsetup As String = ""
        Dim last_elem_location As Integer = -1
        Dim tmploc As Integer = -1


        Dim old_name As String = ""
        Dim multi_union As Boolean = False
        Dim bit_element_location_offset As Integer = 0

        Dim nErrors As Integer = 0
        mNotFoundElements = Nothing
        Try
            ' With no resolver the loader does not fetch external resources referenced by the
            ' file.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(filename)
            For Each node As Xml.XmlNode In xmlDoc.ChildNodes
                If node.Name = "SETUP" Then
                    rootNode = node
                    Exit For
                End If
            Next
            If rootNode Is Nothing Then
                Return False
            End If

            If rootNode.Attributes.Count > 0 Then
                Dim release As Xml.XmlAttribute = rootNode.Attributes("RELEASE")
                Dim attr_scale As Xml.XmlAttribute = rootNode.Attributes("SCALE")
                Dim attr_partial As Xml.XmlAttribute = rootNode.Attributes("PARTIAL")
                ' The version prompt compares the same text ExportXml writes in SCALE; Update
                ' turns it off with the last argument.
                If configrm_if_different_versions AndAlso Not attr_scale Is Nothing AndAlso _
                    (m_Scale.Version.Firmware_Name + " " + m_Scale.Version.Firmware_Release + "." + m_Scale.Version.Firmware_SubRelease) <> attr_scale.Value Then
                    If MessageBox.Show(FMain.Dictionary.GetText("TXT_IMPORT_NOVER_MATCH", DTXT_IMPORT_NOVER_MATCH), _
                                   Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                        Return False
                    End If
                End If
                If Not attr_partial Is Nothing Then
                    If attr_partial.Value.ToLower = "true" Then

                        If MessageBox.Show(FMain.Dictionary.GetText("TXT_PARTIAL_IMPORT", DTXT_PARTIAL_IMPORT), _
                                           Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                            Return False
                        End If
                        ' Set only after the user agrees, so callers know the file held a subset
                        ' of the elements.
                        partial_import = True

                    End If
                End If
            End If


            'recover last configuration
            Dim el_indx As Integer = -1
            For Each myE In m_Elements
                ' The test below skips the continuation of a union: same name as the previous
                ' element, both unions, and a Location still within the previous element's bytes
                ' (tmploc).
                el_indx += 1


                'bit parameters during importing management
                If myE.Name <> old_name OrElse multi_union = False OrElse myE.Union = False OrElse _
                    myE.Location > tmploc Then

                    str = myE.Name.Trim
                    If str = "" Then str = "anonymous"
                    str = str.Replace("+", "P")
                    str = str.Replace(" ", "_")
                    str = str.Replace("/", ":")
                    str = str.Replace("(", "OB")
                    str = str.Replace(")", "CB")
                    ' strconf plays the role of ExportXml's array index, giving "_N0", "_N1" and
                    ' so on.
                    If myE.Number > 1 Then
                        If strconf < 0 Then strconf = 0
                        str += "_N" + strconf.ToString
                    Else
                        strconf = -1
                    End If
                    ' Names are registered even for elements skipped just below, keeping the
                    ' duplicate counters in step with the export.
                    str = ElaboarteWords(str, word, rep, rep_indx)

                    ' RAM elements that are neither readable nor writable take no value from the
                    ' file. Their bytes are left out of the flat string and counted in
                    ' bit_element_location_offset, which later converts a Location into a position
                    ' in that string.
                    If myE.AreaLocation = SetupElements.SETUP_AREA_LOCATION.SETUP_RAM AndAlso Not myE.CanRead AndAlso Not myE.CanWrite Then
                        ' Such BIT elements are still processed when they fall in bytes already
                        ' written or when readable data follows before a bit-7 marker.
                        If myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "BIT" AndAlso (myE.Location <= last_elem_location OrElse DataBitsAfter(el_indx)) Then
                            'count also bit parameters
                        ElseIf myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "BIT" AndAlso (myE.Location > last_elem_location AndAlso (myE.Mask And 128) > 0) Then
                            'end of final bits bytes
                            bit_element_location_offset += 1
                            Continue For
                        Else
                            ' Skipped non-BIT elements shift later positions by their full
                            ' dimension.
                            bit_element_location_offset += myE.Dimension
                            Continue For

                        End If

                    End If

                    ' Flags are cleared first so results from an earlier import do not linger.
                    myE.NotFoundValue = False
                    myE.ChangedInterval = False
                    Dim fnd As Boolean = False
                    'search for node
                    For Each newnode In rootNode.ChildNodes
                        If newnode.Name = str Then
                            Try
                                'search node
                                val = newnode.InnerText

                                myE.Modified = True
                                ' For elements with listed values, the "description" attribute
                                ' picks the value by its text. A text with no match falls back to
                                ' the first listed value and sets NotFoundValue. A missing
                                ' attribute throws inside the Try, leaving the node text as the
                                ' value.
                                If myE.Values IsNot Nothing AndAlso myE.Values.Count > 0 Then
                                    If newnode.Attributes.Count > 0 Then

                                        'mod change value for description
                                        Try
                                            Dim att_descr As Xml.XmlAttribute = newnode.Attributes("description")
                                            Dim found_value As String = ""
                                            'new criteria - no description - set the minimum value
                                            Dim firstvalue As String = ""
                                            For Each dv As SetupValue In myE.Values
                                                If firstvalue = "" Then firstvalue = dv.Value
                                                If dv.Text = att_descr.InnerText Then
                                                    found_value = dv.Value
                                                    Exit For
                                                End If
                                            Next

                                            If found_value <> "" Then
                                                If found_value <> val Then val = found_value
                                            Else ' description or value not found
                                                val = firstvalue
                                                'cause flag
                                                myE.NotFoundValue = True
                                            End If

                                        Catch ex As Exception

                                        End Try

                                    End If
                                ElseIf myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) <> "CHAR" Then
                                    ' Missing min or max attributes throw inside the Try and leave
                                    ' ChangedInterval False.
                                    Try
                                        'controllare min/max
                                        Dim min_int As String = newnode.Attributes.Item("min").InnerText
                                        Dim max_int As String = newnode.Attributes.Item("max").InnerText
                                        ' The comparison is of text, so "10" against a minimum
                                        ' printing as "10.0" counts as changed.
                                        If min_int <> myE.Min.ToString OrElse max_int <> myE.Max.ToString Then
                                            myE.ChangedInterval = True
                                        End If
                                    Catch ex As Exception
                                    End Try

                                End If
                                ' An empty node clears text-like elements; other types take "0",
                                ' or their minimum when it is above zero.
                                If val = "" AndAlso myE.Value <> "" Then
                                    Select Case myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture)
                                        Case "CHAR", "LOGO", "GLOGO"
                                            myE.Value = ""
                                        Case Else
                                            If myE.Min <= 0 Then
                                                myE.Value = "0"
                                            Else
                                                myE.Value = myE.Min
                                            End If
                                    End Select
                                End If
                                Dim valstr As String
                                ' Converts the value to hex, then pads with "0" on the right or
                                ' cuts to two characters per byte: dimension 2 turns "1A" into
                                ' "1A00".
                                valstr = myE.ValueString("0", val)
                                Dim dimvs As Integer = myE.Dimension
                                If dimvs = 0 Then dimvs = 1
                                While valstr.Length < 2 * dimvs
                                    valstr += "0"
                                End While
                                If valstr.Length > 2 * dimvs Then valstr = valstr.Substring(0, 2 * dimvs)

                                ' Elements beyond the furthest location seen are appended; earlier
                                ' locations only merge BIT values, and other elements there add
                                ' nothing.
                                If myE.Location > last_elem_location Then
                                    newsetup += valstr
                                Else
                                    If myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "BIT" Then
                                        ' Location minus the skipped-byte offset gives the byte's
                                        ' position in the flat string.
                                        Dim first As String = newsetup.Substring(0, (myE.Location - bit_element_location_offset) * 2)
                                        Dim last As String
                                        Try
                                            last = newsetup.Substring((myE.Location + dimvs - bit_element_location_offset) * 2)
                                        Catch ex As Exception
                                            last = ""
                                        End Try
                                        If myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "BIT" Then
                                            'is an other bit parameter previously assigned
                                            Dim oldval As Integer = ByteAsciiEncoding.BytesToNumber(newsetup.Substring((myE.Location - bit_element_location_offset) * 2, dimvs * 2), "", False)
                                            ' Clears only this element's mask bits in the byte
                                            ' already there and ORs in the new value: byte 0x05,
                                            ' mask 0x04 and new value 0 give 0x01.
                                            oldval = oldval And (Not myE.Mask)
                                            valstr = ByteAsciiEncoding.NumberToBytes(CInt(ByteAsciiEncoding.BytesToNumber(valstr, "", False)) Or oldval, 1, "0")
                                        End If
                                        newsetup = first + valstr + last
                                    End If

                                End If

                                ' tmploc marks the last byte of the furthest element, used by the
                                ' union skip test.
                                If myE.Location > last_elem_location Then
                                    last_elem_location = myE.Location
                                    tmploc = last_elem_location + myE.Dimension - 1
                                End If
                                ' A node whose value fails to convert counts as not found below,
                                ' so its bytes are still filled and later locations stay aligned.
                                fnd = True
                            Catch ex As Exception
                            End Try

                            Exit For
                        End If
                    Next
                    ' Selection is cleared for every handled element; a partial import then
                    ' reselects just the found ones.
                    myE.IsSelected = False
                    If Not fnd Then
                        ' Only flash, readable or writable elements count as missing; their bytes
                        ' are filled with zeros so later locations stay aligned.
                        If myE.AreaLocation = SetupElements.SETUP_AREA_LOCATION.SETUP_FLASH OrElse myE.CanRead OrElse myE.CanWrite Then
                            myE.NotFound = True
                            ReDim Preserve mNotFoundElements(nErrors)
                            mNotFoundElements(nErrors) = str
                            nErrors += 1

                            Dim dim_val As Integer = myE.Dimension
                            If dim_val = 0 Then dim_val = 1
                            Dim valstr As String = New String("0", 2 * dim_val)

                            If myE.Location > last_elem_location Then
                                newsetup += valstr
                            Else
                                If myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "BIT" Then
                                    Dim first As String = newsetup.Substring(0, (myE.Location - bit_element_location_offset) * 2)
                                    Dim last As String
                                    Try
                                        last = newsetup.Substring((myE.Location + dim_val - bit_element_location_offset) * 2)
                                    Catch ex As Exception
                                        last = ""
                                    End Try
                                    If myE.Type.ToUpper(Globalization.CultureInfo.InvariantCulture) = "BIT" Then
                                        'is an other bit parameter previously assigned
                                        Dim oldval As Integer = ByteAsciiEncoding.BytesToNumber(newsetup.Substring((myE.Location - bit_element_location_offset) * 2, dim_val * 2), "", False)
                                        oldval = oldval And (Not myE.Mask)
                                        valstr = ByteAsciiEncoding.NumberToBytes(CInt(ByteAsciiEncoding.BytesToNumber(valstr, "", False)) Or oldval, 1, "0")
                                    End If
                                    newsetup = first + valstr + last
                                End If
                            End If
                            If myE.Location > last_elem_location Then last_elem_location = myE.Location
                        Else
                            myE.NotFound = False
                        End If
                    Else
                        myE.NotFound = False
                        ' After a partial import the selection shows which elements came from the
                        ' file.
                        If partial_import Then myE.IsSelected = True
                    End If

                    If myE.Number > 1 Then
                        strconf += 1
                        If strconf >= myE.Number Then strconf = -1
                    End If
                    multi_union = myE.Union

                    old_name = myE.Name
                End If
            Next

            ' The flat string becomes m_Value records, split at the definition's flash area size.
            MakeMot(newsetup, Me.Elements.SetupFlashAreaSize)
            Return True

        Catch ex As Exception

            ' Any error is shown and reported as False; m_Value is only replaced when the whole
            ' file was processed.
            MessageBox.Show(ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return False

        End Try

    End Function

#End Region

    '--------------------------------------------------------------
    'setup management facilities
    ' update setup for needed versions
    '--------------------------------------------------------------
    Public Function Update(ByVal oldscalever As String) As UPDATE_SETUP
        ' Builds a stand-alone setup for the old scale so its definition can read the current
        ' m_Value. oldscalever must hold at least 14 characters: name in 0 to 7, release in 8 and
        ' 9, subrelease in 10 and 11, bug release in 12 and 13.
        Dim oldscale As New Scale
        oldscale.Version = New Version
        oldscale.Version.Firmware_Name = oldscalever.Substring(0, 8).Trim
        oldscale.Version.Firmware_Release = oldscalever.Substring(8, 2)
        oldscale.Version.Firmware_SubRelease = oldscalever.Substring(10, 2)
        oldscale.Version.Firmware_BugRelease = oldscalever.Substring(12, 2)

        ' XmlSetupFile for this setup uses only the version fields set above, so the old
        ' definition is found by those fields alone.
        Dim oldssetup As New Setup(oldscale)
        Dim str As String

        'check existence of old and new scale xml files
        If oldssetup.XmlSetupFile = "" Then

            str = String.Format(FMain.Dictionary.GetText("TXT_NOT_AVAILABLE_XML", DTXT_NOT_AVAILABLE_XML), oldscalever.Substring(0, 10) + "." + oldscalever.Substring(10, 2))
            MessageBox.Show(str, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return UPDATE_SETUP.FAILURE
        End If

        ' Both definitions must exist before anything changes.
        If XmlSetupFile = "" Then
            str = String.Format(FMain.Dictionary.GetText("TXT_NOT_AVAILABLE_XML", DTXT_NOT_AVAILABLE_XML), m_Scale.Version.Obfuscated_Version.Substring(0, 12))
            MessageBox.Show(str, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return UPDATE_SETUP.FAILURE
        End If


        ' The old setup reads the current text with the old definition; this object loads its
        ' elements with its own definition.
        oldssetup.Value = m_Value
        'load elements of setup
        If Not oldssetup.LoadElement() Then
            Return UPDATE_SETUP.FAILURE
        End If
        If Not LoadElement() Then
            Return UPDATE_SETUP.FAILURE
        End If

        'do the stuff - export and import
        Dim tmpname As String = Application.StartupPath + "\" + "__setup__.xml"

        ' A stale temporary file that cannot be deleted is reported, but the update goes on.
        If IO.File.Exists(tmpname) Then
            Try
                IO.File.Delete(tmpname)
            Catch ex As Exception
                str = String.Format(FMain.Dictionary.GetText("TXT_SU_UPDATE_ERROR", DTXT_SU_UPDATE_ERROR), UPDATE_ERROR.DELETE_ERROR)
                MessageBox.Show(str, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
        End If

        'old setup export in temp xml format
        Try
            ' Exports the old values to the temporary file, then ImportXml reads them into this
            ' setup without the version prompt, matching values by node name.
            oldssetup.ExportXml(tmpname)
        Catch ex As Exception
            str = String.Format(FMain.Dictionary.GetText("TXT_SU_UPDATE_ERROR", DTXT_SU_UPDATE_ERROR), UPDATE_ERROR.EXPORT_ERROR)
            MessageBox.Show(str, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return UPDATE_SETUP.FAILURE
        End Try

        'new setup import and update
        If Not ImportXml(tmpname, , , False) Then
            str = String.Format(FMain.Dictionary.GetText("TXT_SU_UPDATE_ERROR", DTXT_SU_UPDATE_ERROR), UPDATE_ERROR.IMPORT_ERROR)
            MessageBox.Show(str, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand)
            Return UPDATE_SETUP.FAILURE
        End If

        'update setup code
        Dim ss As String = m_Scale.Version.ay.Substring(10, 8) + m_Scale.Version.ay.Substring(4, 6)
        ' Stores 14 characters from Version.ay; the first 12 are the code EditItem compares, so
        ' the next edit passes without a prompt. Save then writes the migrated setup.
        SetupScale = ss
        'save setup into db
        Save()

        'delete temp file
        Try
            IO.File.Delete(tmpname)
        Catch ex As Exception

        End Try

        'message if ok with changed or not parameters 
        Dim element As SetupElement
        Dim found_new_par As Boolean = False
        Dim found_unkn_val As Boolean = False
        Dim found_ch_interval As Boolean = False

        ' The three flags look only at readable or writable elements, as only those appear in the
        ' editor.
        For Each element In m_Elements
            'count the needed new parameters 
            If element.NotFound Then
                If element.CanRead OrElse element.CanWrite Then
                    found_new_par = True
                End If
            End If
            If element.NotFoundValue Then
                If element.CanRead OrElse element.CanWrite Then
                    found_unkn_val = True
                End If
            End If
            If element.ChangedInterval Then
                If element.CanRead OrElse element.CanWrite Then
                    found_ch_interval = True
                End If
            End If
        Next

        ' Any flag adds its own line to the message and makes the result NEW_PARAMS, so EditItem
        ' passes the flagged elements to the editor.
        If found_new_par OrElse found_unkn_val OrElse found_ch_interval Then
            str = FMain.Dictionary.GetText("TXT_UPDATE_SUCCESFUL", DTXT_UPDATE_SUCCESFUL)
            If found_new_par Then
                str += ControlChars.NewLine
                str += FMain.Dictionary.GetText("TXT_UPDATE_SUCCESFUL_NEW_PARAMS", DTXT_UPDATE_SUCCESFUL_NEW_PARAMS)
            End If
            If found_unkn_val Then
                str += ControlChars.NewLine
                str += FMain.Dictionary.GetText("TXT_UPDATE_SUCCESFUL_NO_VALUES", DTXT_UPDATE_SUCCESFUL_NO_VALUES)
            End If
            If found_ch_interval Then
                str += ControlChars.NewLine
                str += FMain.Dictionary.GetText("TXT_MINMAX_CHANGED", DTXT_MINMAX_CHANGED)
            End If

            ' The result is set through the function name; the message is shown before returning
            ' in both cases.
            Update = UPDATE_SETUP.NEW_PARAMS
        Else
            str = FMain.Dictionary.GetText("TXT_UPDATE_SUCCESFUL", DTXT_UPDATE_SUCCESFUL)
            Update = UPDATE_SETUP.SUCCESSFUL
        End If

        MessageBox.Show(str, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Function


End Class
