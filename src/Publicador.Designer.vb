<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Publicador
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBoxInformacion = New System.Windows.Forms.GroupBox()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.ListViewInformacion = New System.Windows.Forms.ListView()
        Me.Mensaje = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.GroupBoxInformacion.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBoxInformacion
        '
        Me.GroupBoxInformacion.Controls.Add(Me.Panel6)
        Me.GroupBoxInformacion.Controls.Add(Me.Panel3)
        Me.GroupBoxInformacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBoxInformacion.Location = New System.Drawing.Point(5, 5)
        Me.GroupBoxInformacion.Name = "GroupBoxInformacion"
        Me.GroupBoxInformacion.Padding = New System.Windows.Forms.Padding(10)
        Me.GroupBoxInformacion.Size = New System.Drawing.Size(688, 268)
        Me.GroupBoxInformacion.TabIndex = 5
        Me.GroupBoxInformacion.TabStop = False
        Me.GroupBoxInformacion.Text = "Información de progreso:"
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.ListViewInformacion)
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel6.Location = New System.Drawing.Point(10, 23)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(668, 200)
        Me.Panel6.TabIndex = 8
        '
        'ListViewInformacion
        '
        Me.ListViewInformacion.AutoArrange = False
        Me.ListViewInformacion.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Mensaje})
        Me.ListViewInformacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewInformacion.FullRowSelect = True
        Me.ListViewInformacion.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.ListViewInformacion.Location = New System.Drawing.Point(0, 0)
        Me.ListViewInformacion.MultiSelect = False
        Me.ListViewInformacion.Name = "ListViewInformacion"
        Me.ListViewInformacion.Size = New System.Drawing.Size(668, 200)
        Me.ListViewInformacion.TabIndex = 7
        Me.ListViewInformacion.UseCompatibleStateImageBehavior = False
        Me.ListViewInformacion.View = System.Windows.Forms.View.Details
        '
        'Mensaje
        '
        Me.Mensaje.Text = "Mensaje"
        Me.Mensaje.Width = 300
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.Transparent
        Me.Panel3.Controls.Add(Me.ProgressBar)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel3.Location = New System.Drawing.Point(10, 223)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Padding = New System.Windows.Forms.Padding(0, 10, 0, 0)
        Me.Panel3.Size = New System.Drawing.Size(668, 35)
        Me.Panel3.TabIndex = 7
        '
        'ProgressBar
        '
        Me.ProgressBar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProgressBar.Location = New System.Drawing.Point(0, 10)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(668, 25)
        Me.ProgressBar.TabIndex = 6
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.GroupBoxInformacion)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(3, 3)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Padding = New System.Windows.Forms.Padding(5)
        Me.Panel2.Size = New System.Drawing.Size(698, 278)
        Me.Panel2.TabIndex = 7
        '
        'Publicador
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(704, 284)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel2)
        Me.MinimumSize = New System.Drawing.Size(700, 300)
        Me.Name = "Publicador"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.Text = "Publicador"
        Me.GroupBoxInformacion.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents GroupBoxInformacion As System.Windows.Forms.GroupBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Panel6 As System.Windows.Forms.Panel
    Friend WithEvents ListViewInformacion As System.Windows.Forms.ListView
    Friend WithEvents Mensaje As System.Windows.Forms.ColumnHeader
End Class
