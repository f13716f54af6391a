<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImportErrorScanner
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
        Me.components = New System.ComponentModel.Container()
        Me.ImportGrid = New System.Windows.Forms.DataGridView()
        Me.BindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ClearTable = New System.Windows.Forms.Button()
        CType(Me.ImportGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImportGrid
        '
        Me.ImportGrid.AllowUserToAddRows = False
        Me.ImportGrid.AllowUserToDeleteRows = False
        Me.ImportGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ImportGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ImportGrid.Location = New System.Drawing.Point(0, 40)
        Me.ImportGrid.Name = "ImportGrid"
        Me.ImportGrid.ReadOnly = True
        Me.ImportGrid.Size = New System.Drawing.Size(858, 700)
        Me.ImportGrid.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.ClearTable)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(858, 40)
        Me.Panel1.TabIndex = 1
        '
        'ClearTable
        '
        Me.ClearTable.Location = New System.Drawing.Point(8, 8)
        Me.ClearTable.Name = "ClearTable"
        Me.ClearTable.Size = New System.Drawing.Size(184, 23)
        Me.ClearTable.TabIndex = 0
        Me.ClearTable.Text = "Clear Processed Imports"
        Me.ClearTable.UseVisualStyleBackColor = True
        '
        'ImportErrorScanner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(858, 740)
        Me.Controls.Add(Me.ImportGrid)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "ImportErrorScanner"
        Me.Text = "Import Error Scanner"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.ImportGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ImportGrid As DataGridView
    Friend WithEvents BindingSource1 As BindingSource
    Friend WithEvents Panel1 As Panel
    Friend WithEvents ClearTable As Button
End Class
