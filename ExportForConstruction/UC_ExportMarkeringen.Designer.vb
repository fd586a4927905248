<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_ExportMarkeringen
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.CBO_Corridors = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CHK_ExistingLayer = New System.Windows.Forms.CheckBox()
        Me.CBO_ACADLayer = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.BTN_Export = New System.Windows.Forms.Button()
        Me.CHK_Join = New System.Windows.Forms.CheckBox()
        Me.LST_Codes = New System.Windows.Forms.ListView()
        Me.CHK_NewDrawing = New System.Windows.Forms.CheckBox()
        Me.TXT_NewDWG = New System.Windows.Forms.TextBox()
        Me.SaveFileDialog2 = New System.Windows.Forms.SaveFileDialog()
        Me.BTN_CreateDWG = New System.Windows.Forms.Button()
        Me.LBL_Exporting = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(190, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "This tool exports Corridor Feature Lines"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Cursor = System.Windows.Forms.Cursors.No
        Me.Label3.Location = New System.Drawing.Point(10, 67)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(43, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Corridor"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 117)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(71, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Feature Lines"
        '
        'CBO_Corridors
        '
        Me.CBO_Corridors.FormattingEnabled = True
        Me.CBO_Corridors.Location = New System.Drawing.Point(36, 83)
        Me.CBO_Corridors.Name = "CBO_Corridors"
        Me.CBO_Corridors.Size = New System.Drawing.Size(262, 21)
        Me.CBO_Corridors.TabIndex = 10
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 322)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(116, 13)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Select  AutoCAD Layer"
        '
        'CHK_ExistingLayer
        '
        Me.CHK_ExistingLayer.AutoSize = True
        Me.CHK_ExistingLayer.Location = New System.Drawing.Point(13, 286)
        Me.CHK_ExistingLayer.Name = "CHK_ExistingLayer"
        Me.CHK_ExistingLayer.Size = New System.Drawing.Size(159, 17)
        Me.CHK_ExistingLayer.TabIndex = 13
        Me.CHK_ExistingLayer.Text = "Use existing AutoCAD Layer"
        Me.CHK_ExistingLayer.UseVisualStyleBackColor = True
        '
        'CBO_ACADLayer
        '
        Me.CBO_ACADLayer.FormattingEnabled = True
        Me.CBO_ACADLayer.Location = New System.Drawing.Point(36, 338)
        Me.CBO_ACADLayer.Name = "CBO_ACADLayer"
        Me.CBO_ACADLayer.Size = New System.Drawing.Size(262, 21)
        Me.CBO_ACADLayer.TabIndex = 14
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(7, 26)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(154, 13)
        Me.Label6.TabIndex = 16
        Me.Label6.Text = "to 3D polylines on a given layer"
        '
        'BTN_Export
        '
        Me.BTN_Export.Location = New System.Drawing.Point(24, 541)
        Me.BTN_Export.Name = "BTN_Export"
        Me.BTN_Export.Size = New System.Drawing.Size(274, 23)
        Me.BTN_Export.TabIndex = 17
        Me.BTN_Export.Text = "Export Feature Lines"
        Me.BTN_Export.UseVisualStyleBackColor = True
        '
        'CHK_Join
        '
        Me.CHK_Join.AutoSize = True
        Me.CHK_Join.Location = New System.Drawing.Point(13, 374)
        Me.CHK_Join.Name = "CHK_Join"
        Me.CHK_Join.Size = New System.Drawing.Size(92, 17)
        Me.CHK_Join.TabIndex = 18
        Me.CHK_Join.Text = "Join  Polylines"
        Me.CHK_Join.UseVisualStyleBackColor = True
        '
        'LST_Codes
        '
        Me.LST_Codes.Location = New System.Drawing.Point(36, 133)
        Me.LST_Codes.Name = "LST_Codes"
        Me.LST_Codes.Size = New System.Drawing.Size(262, 147)
        Me.LST_Codes.TabIndex = 19
        Me.LST_Codes.UseCompatibleStateImageBehavior = False
        Me.LST_Codes.View = System.Windows.Forms.View.List
        '
        'CHK_NewDrawing
        '
        Me.CHK_NewDrawing.AutoSize = True
        Me.CHK_NewDrawing.Location = New System.Drawing.Point(13, 413)
        Me.CHK_NewDrawing.Name = "CHK_NewDrawing"
        Me.CHK_NewDrawing.Size = New System.Drawing.Size(138, 17)
        Me.CHK_NewDrawing.TabIndex = 21
        Me.CHK_NewDrawing.Text = "Save in a New Drawing"
        Me.CHK_NewDrawing.UseVisualStyleBackColor = True
        '
        'TXT_NewDWG
        '
        Me.TXT_NewDWG.Location = New System.Drawing.Point(24, 446)
        Me.TXT_NewDWG.Name = "TXT_NewDWG"
        Me.TXT_NewDWG.Size = New System.Drawing.Size(244, 20)
        Me.TXT_NewDWG.TabIndex = 22
        '
        'BTN_CreateDWG
        '
        Me.BTN_CreateDWG.Location = New System.Drawing.Point(274, 446)
        Me.BTN_CreateDWG.Name = "BTN_CreateDWG"
        Me.BTN_CreateDWG.Size = New System.Drawing.Size(24, 23)
        Me.BTN_CreateDWG.TabIndex = 23
        Me.BTN_CreateDWG.Text = "..."
        Me.BTN_CreateDWG.UseVisualStyleBackColor = True
        '
        'LBL_Exporting
        '
        Me.LBL_Exporting.AutoSize = True
        Me.LBL_Exporting.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_Exporting.ForeColor = System.Drawing.Color.Red
        Me.LBL_Exporting.Location = New System.Drawing.Point(67, 491)
        Me.LBL_Exporting.Name = "LBL_Exporting"
        Me.LBL_Exporting.Size = New System.Drawing.Size(183, 17)
        Me.LBL_Exporting.TabIndex = 24
        Me.LBL_Exporting.Text = "Exporting, Please wait..."
        '
        'UC_ExportMarkeringen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.LBL_Exporting)
        Me.Controls.Add(Me.BTN_CreateDWG)
        Me.Controls.Add(Me.TXT_NewDWG)
        Me.Controls.Add(Me.CHK_NewDrawing)
        Me.Controls.Add(Me.LST_Codes)
        Me.Controls.Add(Me.CHK_Join)
        Me.Controls.Add(Me.BTN_Export)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.CBO_ACADLayer)
        Me.Controls.Add(Me.CHK_ExistingLayer)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.CBO_Corridors)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Name = "UC_ExportMarkeringen"
        Me.Size = New System.Drawing.Size(315, 580)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents CBO_Corridors As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents CHK_ExistingLayer As System.Windows.Forms.CheckBox
    Friend WithEvents CBO_ACADLayer As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents BTN_Export As System.Windows.Forms.Button
    Friend WithEvents CHK_Join As System.Windows.Forms.CheckBox
    Friend WithEvents LST_Codes As System.Windows.Forms.ListView
    Friend WithEvents CHK_NewDrawing As System.Windows.Forms.CheckBox
    Friend WithEvents TXT_NewDWG As System.Windows.Forms.TextBox
    Friend WithEvents SaveFileDialog2 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents BTN_CreateDWG As System.Windows.Forms.Button
    Friend WithEvents LBL_Exporting As System.Windows.Forms.Label

End Class
