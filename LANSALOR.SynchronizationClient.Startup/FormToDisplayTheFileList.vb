Imports LANSALOR.Shared
Imports System.ComponentModel

''' <summary>
''' Lists the archive's entries in a grid that spans the screen's width. After the form closes,
''' SelectedFile holds "&lt;Type&gt; &lt;name&gt;" for the row the user picked.
''' </summary>
Public Class FormToDisplayTheFileList

    'Variables declared here
    'IMPORTANT
    Public dtFileList As New System.Data.DataTable("ListOfFiles")

    ''' <summary>
    ''' This form sets it only in getUsersSelection, so it stays Nothing if the window closes
    ''' without Enter or a cell click.
    ''' </summary>
    Public SelectedFile As String
    'IMPORTANT - End of declarations

    Private colFiles As LANSALOR.Shared.ZipClass.CollectionOfFiles

    ''' <summary>
    ''' The entries' paths are given a leading "\" here for display, and getUsersSelection
    ''' strips it again before returning the choice.
    ''' </summary>
    Public Sub New(ByVal col As ZipClass.CollectionOfFiles) 'am thinking it is important not to declare this as shared

        'IMPORTANT - The controls on the form will be manipulated here
        'on the form with the data displayed

        colFiles = col

        With dg
            Me.Controls.Add(dg)

            dtFileList.Columns.Add("Type", GetType(String))
            dtFileList.Columns.Add("Name of File or Folder")
            dtFileList.Columns.Add("Not Used", GetType(String))

            Dim c As ZipClass.objectFileOrFolder
            For Each c In colFiles

                Dim dr As System.Data.DataRow
                dr = dtFileList.NewRow()

                ' Folders and entries whose path contains a backslash are shown with a leading
                ' "\". For example "docs\a.txt" becomes "\docs\a.txt", while "a.txt" stays as
                ' it is.
                Dim inTheDirectoryIsTrue As Boolean = False
                If c.Type = ZipClass.EnumObjTypes.Folder Then
                    inTheDirectoryIsTrue = True
                ElseIf c.PathWithoutParentDirec.IndexOf("\") > -1 Then
                    'A file with an absolute path
                    inTheDirectoryIsTrue = True
                End If

                If inTheDirectoryIsTrue Then
                    c.PathWithoutParentDirec = c.PathWithoutParentDirec.Insert(0, "\")
                End If
                dr("Name of File or Folder") = c.PathWithoutParentDirec
                dr("Type") = c.Type
                ' Without a value, this cell would show the column's NullText, which is
                ' "(null)" by default.
                dr("Not Used") = " "
                dtFileList.Rows.Add(dr)
            Next

            'Cover the entire screen's width and most of its height
            Dim pnt As New System.Drawing.Point(0, 0)
            Me.Width = System.Windows.Forms.Screen.GetBounds(pnt).Width
            Me.Height = System.Windows.Forms.Screen.GetBounds(pnt).Height - 30
            Me.BackColor = System.Drawing.Color.Blue

            Dim dgts As New System.Windows.Forms.DataGridTableStyle

            'The DataGridTextBoxColumns define the DataGrid columns properties
            Dim dgcs As System.Windows.Forms.DataGridTextBoxColumn

            dgcs = New System.Windows.Forms.DataGridTextBoxColumn()

            dgcs.MappingName = "Type"
            dgcs.HeaderText = "Type"
            dgcs.Width = 50
            dgts.GridColumnStyles.Add(dgcs)

            dgcs = New System.Windows.Forms.DataGridTextBoxColumn()

            dgcs.MappingName = "Name of File or Folder"

            ' 50 for Type, plus width - 125 for the name, plus 50 for the last column, equals
            ' width - 25, which is the grid width set below. On a 1920 pixel screen that is 50
            ' + 1795 + 50 = 1895.
            dgcs.Width = System.Windows.Forms.Screen.GetBounds(New System.Drawing.Point(0, 0)).Width - 125
            dgcs.HeaderText = "Name of File or Folder"
            dgts.GridColumnStyles.Add(dgcs)

            dgcs = New System.Windows.Forms.DataGridTextBoxColumn()
            dgcs.MappingName = "Not Used"
            dgcs.HeaderText = String.Empty
            dgcs.Width = 50
            dgts.GridColumnStyles.Add(dgcs)

            'Overall table naming schema - columns plus rows
            dgts.MappingName = dtFileList.TableName
            dgts.AlternatingBackColor = System.Drawing.Color.Lime
            ' The style applies only because its MappingName equals the table's name
            ' "ListOfFiles". Renaming the table drops these widths and headers.
            dg.TableStyles.Add(dgts)

            dg.Width = System.Windows.Forms.Screen.GetBounds(New System.Drawing.Point(0, 0)).Width - 25
            dg.Height = Me.Height - 50

            dg.Font = New System.Drawing.Font("Times Roman", 10, FontStyle.Bold)
            ' The grid hosts its cell editor as a child control, so clicks inside a cell reach
            ' dg_Click through this handler rather than through dg.Click.
            AddHandler dg.ControlAdded, AddressOf Me.dg_ControlAdded
            AddHandler dg.ControlRemoved, AddressOf Me.dg_ControlRemoved
            AddHandler dg.Click, AddressOf dg_Click
            AddHandler dg.CurrentCellChanged, AddressOf dg_CurrentCellChanged
            ' Bound last, so the table style and handlers are already in place when the grid
            ' first raises CurrentCellChanged.
            dg.DataSource = dtFileList

        End With

    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Places the screen-sized window at the top-left corner so that it covers the screen.
        Location = New System.Drawing.Point(0, 0)
    End Sub

    Private Sub dg_CurrentCellChanged(ByVal s As Object, ByVal e As EventArgs)

        ' Highlights the whole row, not just the cell, whenever the current cell moves.
        dg.Select(dg.CurrentCell.RowNumber)

    End Sub

    Private Sub dg_ControlAdded(ByVal s As Object, ByVal e As System.Windows.Forms.ControlEventArgs)

        AddHandler e.Control.Click, AddressOf dg_Click

    End Sub

    Private Sub dg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Clicks on the grid itself, such as on headers or scroll bars, are ignored. Only a
        ' click in a cell's edit box chooses a row.
        If TypeOf sender Is System.Windows.Forms.DataGridTextBox Then
            getUsersSelection()
        End If

    End Sub

    Private Sub dg_ControlRemoved(ByVal s As Object, ByVal e As System.Windows.Forms.ControlEventArgs)

        ' Matches the AddHandler in dg_ControlAdded, so a removed editor stops calling
        ' dg_Click.
        RemoveHandler e.Control.Click, AddressOf dg_Click

    End Sub

    Private Sub FormToDisplayTheFiles_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        ' The table is gone after closing, so callers read only SelectedFile.
        If Not IsNothing(dtFileList) Then
            dtFileList.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' WParam carries the bare key code, so Shift+Enter and Ctrl+Enter also choose the row. The
    ''' key is still passed to the base class afterwards.
    ''' </summary>
    Protected Overloads Overrides Function ProcessCmdKey(ByRef Msg As Message, ByVal keyData As Keys) As Boolean
        'Windows is generating two beeps upon pressing Enter because the Datagrid may
        'have trouble handling the 'Enter Arrow' (or perhaps the timing in VS or 
        'Window trapping an invalid keystroke is slower than the handling of Enter
        'in the DataGrid and the application closing).

        If Msg.WParam.ToInt32 = Keys.Enter Then

            getUsersSelection()

        End If
        Return MyBase.ProcessCmdKey(Msg, keyData)

    End Function

    ''' <summary>
    ''' The current cell's row number counts rows as the grid shows them, sorted or not, so it is
    ''' read from the table's DefaultView. If the archive has no entries, row 0 does not exist and
    ''' this throws.
    ''' </summary>
    Private Sub getUsersSelection()

        Dim g As DataGridCell = dg.CurrentCell
        Dim s As String = CType(dtFileList.DefaultView(g.RowNumber)("Type"), String)
        Dim n As String = CType(dtFileList.DefaultView(g.RowNumber)("Name of File or Folder"), String)
        'if it is a folder then trim the first backslash counting from the left
        n = n.TrimStart("\"c)
        ' TrimStart removes every leading backslash, so "\docs\a.txt" is returned as
        ' "docs\a.txt".
        Me.SelectedFile = s + " " + n

        ' Closing here ends a ShowDialog call, after which the caller reads SelectedFile.
        Me.Close()

    End Sub

End Class
