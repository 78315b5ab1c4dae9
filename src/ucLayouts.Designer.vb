<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ucLayouts
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.LayoutGridView = New System.Windows.Forms.DataGridView()
        Me.LayoutName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mnuFilter = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmdActivate = New System.Windows.Forms.Button()
        Me.cmdEdit = New System.Windows.Forms.LinkLabel()
        Me.lbStatus = New System.Windows.Forms.Label()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        CType(Me.LayoutGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LayoutGridView
        '
        Me.LayoutGridView.AllowDrop = True
        Me.LayoutGridView.AllowUserToAddRows = False
        Me.LayoutGridView.AllowUserToDeleteRows = False
        Me.LayoutGridView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.LayoutGridView.BackgroundColor = System.Drawing.SystemColors.WindowFrame
        Me.LayoutGridView.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LayoutGridView.ColumnHeadersHeight = 25
        Me.LayoutGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.LayoutGridView.ColumnHeadersVisible = False
        Me.LayoutGridView.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.LayoutName})
        Me.LayoutGridView.ContextMenuStrip = Me.mnuFilter
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.WindowFrame
        DataGridViewCellStyle1.Font = New System.Drawing.Font(My.Resources.Resources.STRING1, 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.LayoutGridView.DefaultCellStyle = DataGridViewCellStyle1
        Me.LayoutGridView.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.LayoutGridView.GridColor = System.Drawing.Color.DimGray
        Me.LayoutGridView.Location = New System.Drawing.Point(3, 3)
        Me.LayoutGridView.MultiSelect = False
        Me.LayoutGridView.Name = My.Resources.Resources.STRING2
        Me.LayoutGridView.RowHeadersVisible = False
        Me.LayoutGridView.RowHeadersWidth = 20
        Me.LayoutGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.LayoutGridView.ShowCellToolTips = False
        Me.LayoutGridView.Size = New System.Drawing.Size(174, 390)
        Me.LayoutGridView.TabIndex = 2
        Me.LayoutGridView.TabStop = False
        '
        'LayoutName
        '
        Me.LayoutName.DividerWidth = 2
        Me.LayoutName.Frozen = True
        Me.LayoutName.HeaderText = My.Resources.Resources.STRING3
        Me.LayoutName.MinimumWidth = 2
        Me.LayoutName.Name = My.Resources.Resources.STRING4
        Me.LayoutName.Width = 200
        '
        'mnuFilter
        '
        Me.mnuFilter.Name = My.Resources.Resources.STRING5
        Me.mnuFilter.Size = New System.Drawing.Size(61, 4)
        '
        'cmdActivate
        '
        Me.cmdActivate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdActivate.Location = New System.Drawing.Point(91, 365)
        Me.cmdActivate.Name = My.Resources.Resources.STRING6
        Me.cmdActivate.Size = New System.Drawing.Size(85, 27)
        Me.cmdActivate.TabIndex = 18
        Me.cmdActivate.TabStop = False
        Me.cmdActivate.Text = My.Resources.Resources.STRING7
        Me.cmdActivate.UseVisualStyleBackColor = True
        Me.cmdActivate.Visible = False
        '
        'cmdEdit
        '
        Me.cmdEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEdit.AutoSize = True
        Me.cmdEdit.BackColor = System.Drawing.Color.White
        Me.cmdEdit.Location = New System.Drawing.Point(132, 396)
        Me.cmdEdit.Name = My.Resources.Resources.STRING8
        Me.cmdEdit.Padding = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.cmdEdit.Size = New System.Drawing.Size(29, 19)
        Me.cmdEdit.TabIndex = 23
        Me.cmdEdit.TabStop = True
        Me.cmdEdit.Text = My.Resources.Resources.STRING9
        '
        'lbStatus
        '
        Me.lbStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbStatus.AutoSize = True
        Me.lbStatus.Location = New System.Drawing.Point(3, 400)
        Me.lbStatus.Name = My.Resources.Resources.STRING10
        Me.lbStatus.Size = New System.Drawing.Size(37, 13)
        Me.lbStatus.TabIndex = 22
        Me.lbStatus.Text = My.Resources.Resources.STRING11
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.BackColor = System.Drawing.Color.White
        Me.cmdDelete.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdDelete.FlatAppearance.BorderColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdDelete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdDelete.Image = Global.My.Resources.Resources.remove
        Me.cmdDelete.Location = New System.Drawing.Point(105, 395)
        Me.cmdDelete.Name = My.Resources.Resources.STRING12
        Me.cmdDelete.Size = New System.Drawing.Size(20, 20)
        Me.cmdDelete.TabIndex = 21
        Me.cmdDelete.TabStop = False
        Me.cmdDelete.UseVisualStyleBackColor = False
        '
        'cmdAdd
        '
        Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAdd.BackColor = System.Drawing.Color.White
        Me.cmdAdd.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdAdd.FlatAppearance.BorderColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAdd.Image = Global.My.Resources.Resources.plus_icon
        Me.cmdAdd.Location = New System.Drawing.Point(79, 395)
        Me.cmdAdd.Name = My.Resources.Resources.STRING13
        Me.cmdAdd.Size = New System.Drawing.Size(20, 20)
        Me.cmdAdd.TabIndex = 20
        Me.cmdAdd.TabStop = False
        Me.cmdAdd.UseVisualStyleBackColor = False
        '
        'ucLayouts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmdEdit)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.cmdActivate)
        Me.Controls.Add(Me.LayoutGridView)
        Me.Controls.Add(Me.lbStatus)
        Me.MinimumSize = New System.Drawing.Size(180, 0)
        Me.Name = My.Resources.Resources.STRING14
        Me.Size = New System.Drawing.Size(180, 416)
        CType(Me.LayoutGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LayoutGridView As DataGridView
    Friend WithEvents mnuFilter As ContextMenuStrip
    Friend WithEvents LayoutName As DataGridViewTextBoxColumn
    Friend WithEvents cmdActivate As Button
    Friend WithEvents cmdEdit As LinkLabel
    Friend WithEvents lbStatus As Label
    Friend WithEvents cmdDelete As Button
    Friend WithEvents cmdAdd As Button
End Class
