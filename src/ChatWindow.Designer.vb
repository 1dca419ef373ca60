<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChatWindow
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChatWindow))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.UsernamesListBox = New System.Windows.Forms.ListBox()
        Me.ChatSendTextBox = New System.Windows.Forms.TextBox()
        Me.ChatHistoryTextBox = New System.Windows.Forms.RichTextBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.UsernamesListBox, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ChatSendTextBox, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.ChatHistoryTextBox, 1, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(632, 473)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'UsernamesListBox
        '
        Me.UsernamesListBox.BackColor = System.Drawing.Color.Black
        Me.UsernamesListBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UsernamesListBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UsernamesListBox.ForeColor = System.Drawing.Color.Aqua
        Me.UsernamesListBox.FormattingEnabled = True
        Me.UsernamesListBox.IntegralHeight = False
        Me.UsernamesListBox.ItemHeight = 16
        Me.UsernamesListBox.Location = New System.Drawing.Point(3, 3)
        Me.UsernamesListBox.MaximumSize = New System.Drawing.Size(150, 4000)
        Me.UsernamesListBox.MinimumSize = New System.Drawing.Size(150, 280)
        Me.UsernamesListBox.Name = "UsernamesListBox"
        Me.UsernamesListBox.Size = New System.Drawing.Size(150, 401)
        Me.UsernamesListBox.TabIndex = 0
        '
        'ChatSendTextBox
        '
        Me.ChatSendTextBox.BackColor = System.Drawing.Color.Black
        Me.TableLayoutPanel1.SetColumnSpan(Me.ChatSendTextBox, 2)
        Me.ChatSendTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChatSendTextBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChatSendTextBox.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ChatSendTextBox.Location = New System.Drawing.Point(3, 410)
        Me.ChatSendTextBox.MaximumSize = New System.Drawing.Size(9999, 60)
        Me.ChatSendTextBox.MinimumSize = New System.Drawing.Size(300, 28)
        Me.ChatSendTextBox.Multiline = True
        Me.ChatSendTextBox.Name = "ChatSendTextBox"
        Me.ChatSendTextBox.Size = New System.Drawing.Size(626, 60)
        Me.ChatSendTextBox.TabIndex = 1
        '
        'ChatHistoryTextBox
        '
        Me.ChatHistoryTextBox.BackColor = System.Drawing.Color.Black
        Me.ChatHistoryTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChatHistoryTextBox.ForeColor = System.Drawing.Color.White
        Me.ChatHistoryTextBox.Location = New System.Drawing.Point(159, 3)
        Me.ChatHistoryTextBox.MinimumSize = New System.Drawing.Size(200, 200)
        Me.ChatHistoryTextBox.Name = "ChatHistoryTextBox"
        Me.ChatHistoryTextBox.ReadOnly = True
        Me.ChatHistoryTextBox.Size = New System.Drawing.Size(470, 401)
        Me.ChatHistoryTextBox.TabIndex = 2
        Me.ChatHistoryTextBox.Text = ""
        '
        'ChatWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(632, 473)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(640, 500)
        Me.Name = "ChatWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Chat"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents UsernamesListBox As System.Windows.Forms.ListBox
    Friend WithEvents ChatSendTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ChatHistoryTextBox As System.Windows.Forms.RichTextBox

End Class
