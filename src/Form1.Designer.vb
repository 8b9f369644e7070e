<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.InPortList = New System.Windows.Forms.ComboBox()
        Me.InButton = New System.Windows.Forms.Button()
        Me.OutPortList = New System.Windows.Forms.ComboBox()
        Me.MsgText = New System.Windows.Forms.TextBox()
        Me.SendButton = New System.Windows.Forms.Button()
        Me.TempoBox = New System.Windows.Forms.NumericUpDown()
        Me.PlayButton = New System.Windows.Forms.Button()
        Me.LogList = New System.Windows.Forms.ListBox()
        CType(Me.TempoBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'InPortList
        '
        Me.InPortList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.InPortList.Location = New System.Drawing.Point(12, 12)
        Me.InPortList.Name = "InPortList"
        Me.InPortList.Size = New System.Drawing.Size(260, 21)
        Me.InPortList.TabIndex = 0
        '
        'InButton
        '
        Me.InButton.Location = New System.Drawing.Point(280, 10)
        Me.InButton.Name = "InButton"
        Me.InButton.Size = New System.Drawing.Size(100, 23)
        Me.InButton.TabIndex = 1
        Me.InButton.Text = "Open input"
        '
        'OutPortList
        '
        Me.OutPortList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.OutPortList.Location = New System.Drawing.Point(12, 42)
        Me.OutPortList.Name = "OutPortList"
        Me.OutPortList.Size = New System.Drawing.Size(260, 21)
        Me.OutPortList.TabIndex = 2
        '
        'MsgText
        '
        Me.MsgText.Location = New System.Drawing.Point(12, 72)
        Me.MsgText.Name = "MsgText"
        Me.MsgText.Size = New System.Drawing.Size(260, 20)
        Me.MsgText.TabIndex = 3
        '
        'SendButton
        '
        Me.SendButton.Location = New System.Drawing.Point(280, 70)
        Me.SendButton.Name = "SendButton"
        Me.SendButton.Size = New System.Drawing.Size(100, 23)
        Me.SendButton.TabIndex = 4
        Me.SendButton.Text = "Send"
        '
        'TempoBox
        '
        Me.TempoBox.Location = New System.Drawing.Point(12, 102)
        Me.TempoBox.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.TempoBox.Minimum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.TempoBox.Name = "TempoBox"
        Me.TempoBox.Size = New System.Drawing.Size(80, 20)
        Me.TempoBox.TabIndex = 5
        Me.TempoBox.Value = New Decimal(New Integer() {120, 0, 0, 0})
        '
        'PlayButton
        '
        Me.PlayButton.Location = New System.Drawing.Point(280, 100)
        Me.PlayButton.Name = "PlayButton"
        Me.PlayButton.Size = New System.Drawing.Size(100, 23)
        Me.PlayButton.TabIndex = 6
        Me.PlayButton.Text = "Play"
        '
        'LogList
        '
        Me.LogList.Location = New System.Drawing.Point(12, 132)
        Me.LogList.Name = "LogList"
        Me.LogList.Size = New System.Drawing.Size(368, 199)
        Me.LogList.TabIndex = 7
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(392, 343)
        Me.Controls.Add(Me.InPortList)
        Me.Controls.Add(Me.InButton)
        Me.Controls.Add(Me.OutPortList)
        Me.Controls.Add(Me.MsgText)
        Me.Controls.Add(Me.SendButton)
        Me.Controls.Add(Me.TempoBox)
        Me.Controls.Add(Me.PlayButton)
        Me.Controls.Add(Me.LogList)
        Me.Name = "Form1"
        Me.Text = "MIDI tester"
        CType(Me.TempoBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents InPortList As System.Windows.Forms.ComboBox
    Friend WithEvents InButton As System.Windows.Forms.Button
    Friend WithEvents OutPortList As System.Windows.Forms.ComboBox
    Friend WithEvents MsgText As System.Windows.Forms.TextBox
    Friend WithEvents SendButton As System.Windows.Forms.Button
    Friend WithEvents TempoBox As System.Windows.Forms.NumericUpDown
    Friend WithEvents PlayButton As System.Windows.Forms.Button
    Friend WithEvents LogList As System.Windows.Forms.ListBox

End Class
