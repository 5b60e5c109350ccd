' Holds product branding and weigh-console layout values as shared read-only properties for the
' rest of the application. LoadProduct fills them once. If customization.ini exists in the
' Customization folder beside the executable, it reads the PRODUCT section through Dictionary and
' loads icons and images from that folder. Otherwise it assigns built-in text and embedded
' resources. Until LoadProduct has run, the properties return Nothing or default values. Later
' calls do nothing because mLoaded stays set.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports Dallaza.Dictionary

Public Class Product

''' <summary>
''' Set at the end of LoadProduct, so the settings are read only on the first call.
''' </summary>
Private Shared mLoaded As Boolean = False
''' <summary>
''' True only when the values came from customization.ini, which lets callers tell branded values
''' from the built-in ones.
''' </summary>
Private Shared mIsCustom As Boolean = False

#Region "Properties"

Public Shared ReadOnly Property IsCustom() As Boolean
    Get
        Return mIsCustom
    End Get
End Property

Private Shared mProductName As String
Public Shared ReadOnly Property ProductName() As String
    Get
        Return mProductName
    End Get
End Property
Private Shared mProductIcon As Icon
Public Shared ReadOnly Property ProductIcon() As Icon
    Get
        Return mProductIcon
    End Get
End Property
Private Shared mProductImage As Bitmap
Public Shared ReadOnly Property ProductImage() As Bitmap
    Get
        Return mProductImage
    End Get
End Property
Private Shared mCompany As String
Public Shared ReadOnly Property Company() As String
    Get
        Return mCompany
    End Get
End Property
Private Shared mEmail As String
Public Shared ReadOnly Property Email() As String
    Get
        Return mEmail
    End Get
End Property
Private Shared mWWW As String
Public Shared ReadOnly Property Www() As String
    Get
        Return mWWW
    End Get
End Property
Private Shared mCustIcon As Icon
Public Shared ReadOnly Property CustIcon() As Icon
    Get
        Return mCustIcon
    End Get
End Property
Private Shared mProductBackImage As Bitmap
Public Shared ReadOnly Property ProductBackImage() As Bitmap
    Get
        Return mProductBackImage
    End Get
End Property
Private Shared mAddress As String
Public Shared ReadOnly Property Address() As String
    Get
        Return mAddress
    End Get
End Property
Private Shared mCity As String
Public Shared ReadOnly Property City() As String
    Get
        Return mCity
    End Get
End Property
Private Shared mCountry As String
Public Shared ReadOnly Property Country() As String
    Get
        Return mCountry
    End Get
End Property
Private Shared mPhone As String
Public Shared ReadOnly Property Phone() As String
    Get
        Return mPhone
    End Get
End Property
Private Shared mFax As String
Public Shared ReadOnly Property Fax() As String
    Get
        Return mFax
    End Get
End Property
Private Shared mDriverIcon As Icon
Public Shared ReadOnly Property DriverIcon() As Icon
    Get
        Return mDriverIcon
    End Get
End Property
Private Shared mWCSkin As Bitmap
Public Shared ReadOnly Property WCSkin() As Bitmap
    Get
        Return mWCSkin
    End Get
End Property
Private Shared mWCIcon As Icon
Public Shared ReadOnly Property WCIcon() As Icon
    Get
        Return mWCIcon
    End Get
End Property
Private Shared mWCName As String
Public Shared ReadOnly Property WCName() As String
    Get
        Return mWCName
    End Get
End Property
''' <summary>
''' Layout values use -1 as a not-set marker. ReadCoupleData gives (-1, -1) for a missing or bad
''' entry, while the default branch sets only X or Width to -1.
''' </summary>
Private Shared mWCWeightLabelLocation As Point
Public Shared ReadOnly Property WCWeightLabelLocation() As Point
    Get
        Return mWCWeightLabelLocation
    End Get
End Property
Private Shared mWCWeightLabelSize As Size
Public Shared ReadOnly Property WCWeightLabelSize() As Size
    Get
        Return mWCWeightLabelSize
    End Get
End Property
Private Shared mWCZeroKeyLocation As Point
Public Shared ReadOnly Property WCZeroKeyLocation() As Point
    Get
        Return mWCZeroKeyLocation
    End Get
End Property
Private Shared mWCZeroKeySize As Size
Public Shared ReadOnly Property WCZeroKeySize() As Size
    Get
        Return mWCZeroKeySize
    End Get
End Property
Private Shared mWCTareKeyLocation As Point
Public Shared ReadOnly Property WCTareKeyLocation() As Point
    Get
        Return mWCTareKeyLocation
    End Get
End Property
Private Shared mWCTareKeySize As Size
Public Shared ReadOnly Property WCTareKeySize() As Size
    Get
        Return mWCTareKeySize
    End Get
End Property
Private Shared mWCCKeyLocation As Point
Public Shared ReadOnly Property WCCKeyLocation() As Point
    Get
        Return mWCCKeyLocation
    End Get
End Property
Private Shared mWCCKeySize As Size
Public Shared ReadOnly Property WCCKeySize() As Size
    Get
        Return mWCCKeySize
    End Get
End Property
''' <summary>
''' False only when NETUPDATE reads "false" in any letter case. A missing key or any other text
''' gives True, and the built-in defaults also give True.
''' </summary>
Private Shared mNetUPdate As Boolean
Public Shared ReadOnly Property NetUpdate() As Boolean
    Get
        Return mNetUPdate
    End Get
End Property
#End Region

''' <summary>
''' Parses a pair such as "120, 45" into Point(120, 45), trimming the whitespace around each number.
''' A missing key, a part count other than two, a non-integer or a negative number all give (-1,
''' -1). As a result, both coordinates are set or neither is.
''' </summary>
Private Shared Function ReadCoupleData(ByVal dict As Dictionary.Dictionary, ByVal key As String) As Point
    Dim res As New Point(-1, -1)
    Dim str As String = dict.GetText(key, "")
    If str <> "" Then
        Dim s() As String = str.Split(","c)
        If Not (s Is Nothing) AndAlso s.Length = 2 Then
            Dim v(1) As Integer
            Dim ok As Boolean = True
            For ii As Integer = 0 To 1
                s(ii) = s(ii).Trim()
                ' Because negatives are rejected, a valid result never contains -1.
                If Not (Integer.TryParse(s(ii), v(ii))) OrElse v(ii) < 0 Then
                    ok = False
                    Exit For
                End If
            Next
            If ok Then
                res = New Point(v(0), v(1))
            End If
        End If
    End If
    Return res
End Function

''' <summary>
''' Call this before reading any property. In the custom branch, a value stays Nothing or empty when
''' the file omits its key or the referenced image cannot be read.
''' </summary>
Public Shared Sub LoadProduct()
    If Not mLoaded Then
        ' Built from Application.StartupPath, so the file is found beside the executable whatever
        ' the current directory is.
        Dim sFile As String = Application.StartupPath + "\Customization\customization.ini"
        If System.IO.File.Exists(sFile) Then
            ' Every key below is read from the PRODUCT section of that file.
            Dim d As New Dictionary.Dictionary(sFile, "PRODUCT")
            Dim s As String = d.GetText("NAME", "")
            ' An empty NAME falls back to a fixed default product name.
            If s <> "" Then
                mProductName = s
            Else
                mProductName = "ScaleTools"
            End If
            s = d.GetText("ICON", "")
            If s <> "" Then
                ' Image and icon names are relative to the Customization folder. A missing file is
                ' skipped, and a load failure is swallowed by the empty Catch, so the field stays
                ' Nothing.
                If System.IO.File.Exists(Application.StartupPath + "\Customization\" + s) Then
                    Try
                        mProductIcon = New Icon(Application.StartupPath + "\Customization\" + s)
                    Catch ex As Exception
                    End Try
                End If
            End If
            s = d.GetText("IMAGE", "")
            If s <> "" Then
                ' Path.Combine returns s itself when s is an absolute path, whereas the
                ' concatenated icon paths always stay under Customization.
                Dim img As String = System.IO.Path.Combine(Application.StartupPath, "Customization", s)
                If System.IO.File.Exists(img) Then
                    Try
                        mProductImage = New Bitmap(img)
                    Catch ex As Exception
                    End Try
                End If
            End If
            s = d.GetText("BACKIMAGE", "")
            If s <> "" Then
                Dim img As String = System.IO.Path.Combine(Application.StartupPath, "Customization", s)
                If System.IO.File.Exists(img) Then
                    Try
                        mProductBackImage = New Bitmap(img)
                    Catch ex As Exception
                    End Try
                End If
            End If
            mCompany = d.GetText("COMPANY", "")
            mEmail = d.GetText("EMAIL", "")
            mWWW = d.GetText("WWW", "")
            s = d.GetText("CUSTICON", "")
            If s <> "" Then
                Dim img As String = Application.StartupPath + "\Customization\" + s
                If System.IO.File.Exists(img) Then
                    Try
                        mCustIcon = New Icon(img)
                    Catch ex As Exception
                    End Try
                End If
            End If
            s = d.GetText("DRVICON", "")
            If s <> "" Then
                Dim img As String = Application.StartupPath + "\Customization\" + s
                If System.IO.File.Exists(img) Then
                    Try
                        mDriverIcon = New Icon(img)
                    Catch ex As Exception
                    End Try
                End If
            End If
            mAddress = d.GetText("ADDRESS", "")
            mCity = d.GetText("CITY", "")
            mCountry = d.GetText("COUNTRY", "")
            mPhone = d.GetText("PHONE", "")
            mFax = d.GetText("FAX", "")
            s = d.GetText("WCSKIN", "")
            If s <> "" Then
                Dim img As String = System.IO.Path.Combine(Application.StartupPath, "Customization", s)
                If System.IO.File.Exists(img) Then
                    Try
                        mWCSkin = New Bitmap(img)
                    Catch ex As Exception
                    End Try
                End If
            End If
            s = d.GetText("WCICON", "")
            If s <> "" Then
                If System.IO.File.Exists(Application.StartupPath + "\Customization\" + s) Then
                    Try
                        mWCIcon = New Icon(Application.StartupPath + "\Customization\" + s)
                    Catch ex As Exception
                    End Try
                End If
            End If
            mWCName = d.GetText("WCNAME", "")
            ' Each location and each size comes from its own key. Sizes reuse the Point parser, so
            ' a missing size becomes Size(-1, -1).
            mWCWeightLabelLocation = ReadCoupleData(d, "WC_WEIGHT_LOC")
            Dim p As Point = ReadCoupleData(d, "WC_WEIGHT_SIZE")
            mWCWeightLabelSize = New Size(p.X, p.Y)
            mWCZeroKeyLocation = ReadCoupleData(d, "WC_ZERO_LOC")
            p = ReadCoupleData(d, "WC_ZERO_SIZE")
            mWCZeroKeySize = New Size(p.X, p.Y)
            mWCTareKeyLocation = ReadCoupleData(d, "WC_TARE_LOC")
            p = ReadCoupleData(d, "WC_TARE_SIZE")
            mWCTareKeySize = New Size(p.X, p.Y)
            mWCCKeyLocation = ReadCoupleData(d, "WC_C_LOC")
            p = ReadCoupleData(d, "WC_C_SIZE")
            mWCCKeySize = New Size(p.X, p.Y)
            s = d.GetText("NETUPDATE", "").ToLower
            If s = "false" Then
                mNetUPdate = False
            Else
                mNetUPdate = True
            End If
            ' Reached even when every key was empty, because the presence of the file alone marks
            ' the product as custom.
            mIsCustom = True
        Else
            ' Without the file, fixed branding text and embedded resources are used, and the skin,
            ' driver icon and console icon are left Nothing.
            mProductName = "BelmeTix"
            mCompany = "Sample Scales S.r.l."
            mEmail = "info@scales.example"
            mWWW = "http://www.scales.example"
            mAddress = "Via Esempio 1"
            mCity = "00000 Sample Town"
            mCountry = "Italy"
            mPhone = "Tel. +00 0000 000000"
            mFax = "Fax +00 0000 000001"
            mProductIcon = My.Resources.Dallaza32
            mProductImage = My.Resources.Dallaza
            mCustIcon = My.Resources.Dallaza16
            mDriverIcon = Nothing
            mProductBackImage = My.Resources.Diniback
            mWCSkin = Nothing
            mWCIcon = Nothing
            mWCName = "Weigh Console"
            ' Only X and Width get -1 here, while ReadCoupleData sets both parts, so a test on X
            ' or Width sees the not-set marker in either branch.
            mWCWeightLabelLocation.X = -1
            mWCWeightLabelSize.Width = -1
            mWCZeroKeyLocation.X = -1
            mWCZeroKeySize.Width = -1
            mWCTareKeyLocation.X = -1
            mWCTareKeySize.Width = -1
            mWCCKeyLocation.X = -1
            mWCCKeySize.Width = -1
            mNetUPdate = True
            mIsCustom = False
        End If
        ' Set after either branch, so later calls return at once even if some images failed to
        ' load.
        mLoaded = True
    End If
End Sub

End Class
