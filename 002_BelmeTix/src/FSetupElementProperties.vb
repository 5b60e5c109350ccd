Public Class FSetupElementProperties
    Inherits Dallaza.FormSimpleDialog

    ''' <summary>
    ''' Set up the properties of a single element
    ''' </summary>
    ''' <param name="elem">the element</param>
    Sub New(elem As Object)
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Must follow InitializeComponent, which creates pgdProperties; the grid edits elem
        ' itself.
        pgdProperties.SelectedObject = elem

    End Sub

End Class
