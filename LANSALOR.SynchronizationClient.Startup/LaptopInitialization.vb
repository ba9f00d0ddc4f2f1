' Windows form that collects an activation code and hands it to SyncController.ValidateLaptop,
' showing a picture and an instruction text chosen by a message number given at construction. The
' constructors store whether the laptop is being reinitialized and which message to show. Load
' reads the embedded picture, writes the instructions and keeps the form on top. Next passes the
' trimmed code, the form itself and the reinitialize flag to the validator; any result other than
' LaptopValid rewrites the instructions and leaves the form open. Two private helpers build a
' table of environment variables and create a directory with full control for the current Windows
' account.
Imports System.Reflection
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports TALMEBEX.SyncProxyService.Services

Public Class LaptopInitialization

    ''' <summary>
    ''' Passed unchanged to SyncController.ValidateLaptop on each Next click; it stays False unless
    ''' a constructor sets it.
    ''' </summary>
    Private _reinitialize As Boolean = False
    ''' <summary>
    ''' Selects the instruction text, 0 to 4; the default 0 gives the not-initialized message.
    ''' </summary>
    Private _messageId As Byte = 0

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Chains to the parameterless constructor first so InitializeComponent runs before the flag is
    ''' stored; _messageId stays 0.
    ''' </summary>
    Public Sub New(ByVal reinitialize As Boolean)
        MyClass.New()
        Me._reinitialize = reinitialize
    End Sub
    ''' <summary>
    ''' Also picks the instruction message; for example 1 shows the text about a missing validation
    ''' key.
    ''' </summary>
    Public Sub New(ByVal reinitialize As Boolean, ByVal messageId As Byte)
        MyClass.New()

        Me._reinitialize = reinitialize
        Me._messageId = messageId
    End Sub

    Private Sub LaptopInitialization_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' this method retrieves the image file from the entry assembly,
        ' under the namespace of this form
        Dim entryAssembly As [Assembly] = System.Reflection.Assembly.GetEntryAssembly()

        ' Get the name of the image within the assembly.
        Dim myNameSpace As String = Me.GetType.Namespace
        ' For example "LANSALOR.SynchronizationClient.Startup.helpdesk.jpg". If no resource has
        ' this name in the entry assembly, the form shows no picture and raises no error.
        Dim sImageName As [String] = myNameSpace + ".helpdesk.jpg"

        ' Load the image.
        Dim myStream As Stream = entryAssembly.GetManifestResourceStream(sImageName)

        ' Check that the image can be found.
        If Not myStream Is Nothing Then
            ' Load image.
            Dim myImage As New Bitmap(myStream)
            ' Show image.
            Me.PictureBox1.Image = myImage

            myStream.Close()
        End If

        ' Fills the label from _messageId once the form loads.
        DisplayInstructionLabel(_messageId)

        Me.TopMost = True
    End Sub

    Private Sub cancelProcessButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelProcessButton.Click
        ' End follows Close and terminates the whole process at once, so no code that would run
        ' after this form closes gets to run.
        Me.Close()
        End
    End Sub

    Private Sub nextButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nextButton.Click

        ' Blank or whitespace-only input is rejected here, before any validation call is made.
        If Me.initializationKeyTextBox.Text.Trim() = "" Then
            MessageBox.Show("You must provide an Activation Code before proceeding.")
            Exit Sub
        End If

        ' Any status other than LaptopValid keeps the form open.
        Dim validationResult As Byte = SyncController.ValidateLaptop(Me.initializationKeyTextBox.Text.Trim(), Me, Me._reinitialize)

        ' The byte result is compared with LaptopDataStatusCode.LaptopValid; on success this
        ' handler does nothing more.
        If Not validationResult = LaptopDataStatusCode.LaptopValid Then
            ' Only the constructors assign _messageId, so the same instruction text is written
            ' again.
            DisplayInstructionLabel(Me._messageId)
            Exit Sub
        End If

    End Sub
    Private Sub DisplayInstructionLabel(ByVal statusCode As Byte)
        ' Only _messageId decides the text, not the argument; a value outside 0 to 4 matches no
        ' case and leaves the label as it was.
        Select Case Me._messageId
            Case 0
                instructionsLabel.Text = "This computer has not been initialized.  " + System.Environment.NewLine() + System.Environment.NewLine() + "Please call the Helpdesk and request an ""Validation Key""." + System.Environment.NewLine() + System.Environment.NewLine() + "Enter the Code in the box below and click ""Next""."
            Case 1
                instructionsLabel.Text = "Validation Key does not exist." + System.Environment.NewLine() + System.Environment.NewLine() + "Please call the Helpdesk and request an ""Validation Key""." + System.Environment.NewLine() + System.Environment.NewLine() + "Enter the Code in the box below and click ""Next""."
            Case 2
                instructionsLabel.Text = "Authorization Key does not exist. For NDT Syncronization Authorization Key is also needed." + System.Environment.NewLine() + System.Environment.NewLine() + "Please call the Helpdesk and request to set up this clinic to support NDT." + System.Environment.NewLine() + System.Environment.NewLine() + "Enter the Code in the box below and click ""Next""."
            Case 3
                instructionsLabel.Text = "NDT server is unknown." + System.Environment.NewLine() + System.Environment.NewLine() + "Please call the Helpdesk and request to set up this NDT clinic to have a NDT server name." + System.Environment.NewLine() + System.Environment.NewLine() + "Enter the Code in the box below and click ""Next""."
            Case 4
                instructionsLabel.Text = "Validation is not successful." + System.Environment.NewLine() + System.Environment.NewLine() + "Please call the Helpdesk."
        End Select

    End Sub
    ''' <summary>
    ''' Builds a one-table DataSet with one row per environment variable, the name in the first
    ''' column and the value in the second. Columns.Add with no arguments gives default names such
    ''' as Column1 and Column2.
    ''' </summary>
    Private Function CollectEnvVariables() As DataSet
        Dim varDataSet As New DataSet
        Dim theEnvVariables As System.Collections.IDictionary = System.Environment.GetEnvironmentVariables()
        ' Build a table to store Environment variables.
        varDataSet.Tables.Add()
        varDataSet.Tables(0).Columns.Add()
        varDataSet.Tables(0).Columns.Add()

        Dim rows As DataRowCollection = varDataSet.Tables(0).Rows
        Dim de As DictionaryEntry
        For Each de In theEnvVariables
            Dim rowValues(1) As Object
            rowValues(0) = de.Key
            rowValues(1) = de.Value
            rows.Add(rowValues)
        Next

        Return varDataSet

    End Function

    ''' <summary>
    ''' Creates the directory when it is missing. It then adds an Allow rule that grants full
    ''' control to the current Windows account and writes the changed security back to the path.
    ''' </summary>
    Private Sub CreateDirectory(ByVal path As String)
        Dim di As New DirectoryInfo(path)
        If Not di.Exists Then
            di.Create()
        End If
        Dim oIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim fileAccessRule As New FileSystemAccessRule(oIdentity.Name, FileSystemRights.FullControl, AccessControlType.Allow)
        Dim directorySecurity As FileSecurity = File.GetAccessControl(path)
        Call directorySecurity.GetAccessRules(True, True, GetType(NTAccount))
        directorySecurity.AddAccessRule(fileAccessRule)
        File.SetAccessControl(path, directorySecurity)

    End Sub

End Class
