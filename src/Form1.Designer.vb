Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnDmt2Rst As System.Windows.Forms.Button
    Friend WithEvents btnParcel2Rst As System.Windows.Forms.Button
    Friend WithEvents btnLs2Asc As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Label1 As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnDmt2Rst = New System.Windows.Forms.Button
        Me.btnParcel2Rst = New System.Windows.Forms.Button
        Me.btnLs2Asc = New System.Windows.Forms.Button
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnDmt2Rst
        '
        Me.btnDmt2Rst.Location = New System.Drawing.Point(16, 24)
        Me.btnDmt2Rst.Name = "btnDmt2Rst"
        Me.btnDmt2Rst.Size = New System.Drawing.Size(136, 32)
        Me.btnDmt2Rst.TabIndex = 0
        Me.btnDmt2Rst.Text = "DEM (*.asc -->* .rst)"
        '
        'btnParcel2Rst
        '
        Me.btnParcel2Rst.Location = New System.Drawing.Point(16, 72)
        Me.btnParcel2Rst.Name = "btnParcel2Rst"
        Me.btnParcel2Rst.Size = New System.Drawing.Size(136, 32)
        Me.btnParcel2Rst.TabIndex = 1
        Me.btnParcel2Rst.Text = "Parcel (*.asc --> *.rst)"
        '
        'btnLs2Asc
        '
        Me.btnLs2Asc.Location = New System.Drawing.Point(16, 120)
        Me.btnLs2Asc.Name = "btnLs2Asc"
        Me.btnLs2Asc.Size = New System.Drawing.Size(136, 32)
        Me.btnLs2Asc.TabIndex = 2
        Me.btnLs2Asc.Text = "LS factor (*.rst --> *.asc)"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Title = "Open DEM ..."
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 160)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(264, 24)
        Me.Label1.TabIndex = 4
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 190)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnLs2Asc)
        Me.Controls.Add(Me.btnParcel2Rst)
        Me.Controls.Add(Me.btnDmt2Rst)
        Me.Name = "Form1"
        Me.Text = "LS converter 1.0"
        Me.ResumeLayout(False)

    End Sub

End Class
