' About dialog shared by Service Control and ZipLogs (ZipLogs compiles this same file).
' It names only what every VB WinForms program has: My.Application.Info and the Windows Forms types.
Public Class AboutBox
  Inherits System.Windows.Forms.Form

  Private ProductLabel As System.Windows.Forms.Label
  Private VersionLabel As System.Windows.Forms.Label
  Private CopyrightLabel As System.Windows.Forms.Label
  Private CompanyLabel As System.Windows.Forms.Label
  Private DetailsTextBox As System.Windows.Forms.TextBox
  ''' <summary>
  ''' Declared WithEvents so that the Handles clause of DetailsButton_Click can attach to this
  ''' button.
  ''' </summary>
  Private WithEvents DetailsButton As System.Windows.Forms.Button
  Private OKButton As System.Windows.Forms.Button

  Public Sub New()
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Shows the button that lists the application's details (path and loaded assemblies).
  ''' </summary>
  Public Property AppDetailsButton() As Boolean
    Get
      Return ShowDetailsButton
    End Get
    Set(ByVal value As Boolean)
      ShowDetailsButton = value
      DetailsButton.Visible = value
    End Set
  End Property
  ''' <summary>
  ''' Backing field of AppDetailsButton. The button itself starts hidden in InitializeComponent, so
  ''' it only appears after the property is set to True.
  ''' </summary>
  Private ShowDetailsButton As Boolean

  Private Sub InitializeComponent()
    ProductLabel = New System.Windows.Forms.Label
    VersionLabel = New System.Windows.Forms.Label
    CopyrightLabel = New System.Windows.Forms.Label
    CompanyLabel = New System.Windows.Forms.Label
    DetailsTextBox = New System.Windows.Forms.TextBox
    DetailsButton = New System.Windows.Forms.Button
    OKButton = New System.Windows.Forms.Button
    Dim y As Integer = 12
    For Each lbl As System.Windows.Forms.Label In New System.Windows.Forms.Label() {ProductLabel, VersionLabel, CopyrightLabel, CompanyLabel}
      lbl.AutoSize = True
      lbl.Location = New System.Drawing.Point(12, y)
      Controls.Add(lbl)
      y = y + 22
    Next
    DetailsTextBox.Multiline = True
    DetailsTextBox.ReadOnly = True
    DetailsTextBox.TabStop = False
    DetailsTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    DetailsTextBox.Location = New System.Drawing.Point(12, y)
    DetailsTextBox.Size = New System.Drawing.Size(376, 120)
    DetailsButton.Text = "App Details..."
    DetailsButton.Location = New System.Drawing.Point(12, y + 130)
    DetailsButton.Size = New System.Drawing.Size(100, 23)
    DetailsButton.Visible = False
    OKButton.Text = "OK"
    OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
    OKButton.Location = New System.Drawing.Point(313, y + 130)
    OKButton.Size = New System.Drawing.Size(75, 23)
    Controls.AddRange(New System.Windows.Forms.Control() {DetailsTextBox, DetailsButton, OKButton})
    AcceptButton = OKButton
    CancelButton = OKButton
    ClientSize = New System.Drawing.Size(400, y + 165)
    FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    MaximizeBox = False
    MinimizeBox = False
    ShowInTaskbar = False
    StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
  End Sub

  Private Sub AboutBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    With My.Application.Info
      Text = "About " & .Title
      ProductLabel.Text = .ProductName
      VersionLabel.Text = "Version " & .Version.ToString
      CopyrightLabel.Text = .Copyright
      CompanyLabel.Text = .CompanyName
      DetailsTextBox.Text = .Description
    End With
  End Sub

  Private Sub DetailsButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DetailsButton.Click
    ' Replaces the description with the program's folder, then one line for each loaded assembly,
    ' giving its name and version separated by two spaces.
    Dim details As New System.Text.StringBuilder
    details.AppendLine(My.Application.Info.DirectoryPath)
    For Each asm As System.Reflection.Assembly In My.Application.Info.LoadedAssemblies
      details.AppendLine(asm.GetName.Name & "  " & asm.GetName.Version.ToString)
    Next
    DetailsTextBox.Text = details.ToString
  End Sub

End Class
