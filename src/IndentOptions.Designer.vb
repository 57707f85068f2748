<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.Runtime.InteropServices.ComVisible(False)> _
Partial Class IndentOptions
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.AddLinesNumbers = New System.Windows.Forms.CheckBox()
        Me.AddColons = New System.Windows.Forms.CheckBox()
        Me.AddErrorsHandlers = New System.Windows.Forms.CheckBox()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.AddLinesNumbers)
        Me.FlowLayoutPanel1.Controls.Add(Me.AddColons)
        Me.FlowLayoutPanel1.Controls.Add(Me.AddErrorsHandlers)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(4)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(257, 121)
        Me.FlowLayoutPanel1.TabIndex = 5
        '
        'AddLinesNumbers
        '
        Me.AddLinesNumbers.AutoSize = True
        Me.AddLinesNumbers.Checked = Global.OfficeProgrammingHelper.Settings.Default.AddLinesNumbers
        Me.AddLinesNumbers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AddLinesNumbers.DataBindings.Add(New System.Windows.Forms.Binding("Checked", Global.OfficeProgrammingHelper.Settings.Default, "AddLinesNumbers", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.AddLinesNumbers.Location = New System.Drawing.Point(3, 3)
        Me.AddLinesNumbers.Name = "AddLinesNumbers"
        Me.AddLinesNumbers.Size = New System.Drawing.Size(151, 22)
        Me.AddLinesNumbers.TabIndex = 6
        Me.AddLinesNumbers.Text = "Add lines Numbers"
        Me.AddLinesNumbers.UseVisualStyleBackColor = True
        '
        'AddColons
        '
        Me.AddColons.AutoSize = True
        Me.AddColons.Checked = Global.OfficeProgrammingHelper.Settings.Default.AddColons
        Me.AddColons.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AddColons.DataBindings.Add(New System.Windows.Forms.Binding("Checked", Global.OfficeProgrammingHelper.Settings.Default, "AddColons", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.AddColons.Location = New System.Drawing.Point(3, 31)
        Me.AddColons.Name = "AddColons"
        Me.AddColons.Size = New System.Drawing.Size(230, 22)
        Me.AddColons.TabIndex = 7
        Me.AddColons.Text = "Add colons after lines numbers"
        Me.AddColons.UseVisualStyleBackColor = True
        '
        'AddErrorsHandlers
        '
        Me.AddErrorsHandlers.AutoSize = True
        Me.AddErrorsHandlers.Checked = Global.OfficeProgrammingHelper.Settings.Default.AddErrorsHandlers
        Me.AddErrorsHandlers.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AddErrorsHandlers.DataBindings.Add(New System.Windows.Forms.Binding("Checked", Global.OfficeProgrammingHelper.Settings.Default, "AddErrorsHandlers", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.AddErrorsHandlers.Location = New System.Drawing.Point(3, 59)
        Me.AddErrorsHandlers.Name = "AddErrorsHandlers"
        Me.AddErrorsHandlers.Size = New System.Drawing.Size(161, 22)
        Me.AddErrorsHandlers.TabIndex = 8
        Me.AddErrorsHandlers.Text = "Add Errors Handlers"
        Me.AddErrorsHandlers.UseVisualStyleBackColor = True
        '
        'IndentOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 18.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(257, 121)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "IndentOptions"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Indent Options"
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AddLinesNumbers As System.Windows.Forms.CheckBox
    Friend WithEvents AddColons As System.Windows.Forms.CheckBox
    Friend WithEvents AddErrorsHandlers As System.Windows.Forms.CheckBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
End Class
