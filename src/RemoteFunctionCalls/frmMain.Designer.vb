Namespace RemoteFunctionCalls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form


    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBarCode = New System.Windows.Forms.TextBox()
        Me.btnGetSandRueck = New System.Windows.Forms.Button()
        Me.lblGetSandRueckStatus = New System.Windows.Forms.Label()
        Me.btnConfirmSandingNbr = New System.Windows.Forms.Button()
        Me.lblSandingConfirmRslt = New System.Windows.Forms.Label()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.lblErrorNbr = New System.Windows.Forms.Label()
        Me.lblErrorMsg = New System.Windows.Forms.Label()
        Me.lblErrType = New System.Windows.Forms.Label()
        Me.lblErrTypeRslt = New System.Windows.Forms.Label()
        Me.lblErrorNbrRslt = New System.Windows.Forms.Label()
        Me.lblErrorMsgRslt = New System.Windows.Forms.Label()
        Me.lblConfirmationRslt = New System.Windows.Forms.Label()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.lblReaderStatus = New System.Windows.Forms.Label()
        Me.lblReaderState = New System.Windows.Forms.Label()
        Me.btnWrite = New System.Windows.Forms.Button()
        Me.txtValToWrite = New System.Windows.Forms.TextBox()
        Me.lblSAPStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(103, 67)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Barcode No"
        '
        'txtBarCode
        '
        Me.txtBarCode.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBarCode.Location = New System.Drawing.Point(189, 64)
        Me.txtBarCode.Name = "txtBarCode"
        Me.txtBarCode.Size = New System.Drawing.Size(235, 26)
        Me.txtBarCode.TabIndex = 1
        '
        'btnGetSandRueck
        '
        Me.btnGetSandRueck.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGetSandRueck.Location = New System.Drawing.Point(513, 26)
        Me.btnGetSandRueck.Name = "btnGetSandRueck"
        Me.btnGetSandRueck.Size = New System.Drawing.Size(160, 64)
        Me.btnGetSandRueck.TabIndex = 2
        Me.btnGetSandRueck.Text = "1 Empfangen"
        Me.btnGetSandRueck.UseVisualStyleBackColor = True
        '
        'lblGetSandRueckStatus
        '
        Me.lblGetSandRueckStatus.AutoSize = True
        Me.lblGetSandRueckStatus.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGetSandRueckStatus.Location = New System.Drawing.Point(103, 146)
        Me.lblGetSandRueckStatus.Name = "lblGetSandRueckStatus"
        Me.lblGetSandRueckStatus.Size = New System.Drawing.Size(216, 20)
        Me.lblGetSandRueckStatus.TabIndex = 3
        Me.lblGetSandRueckStatus.Tag = "{0}"
        Me.lblGetSandRueckStatus.Text = "Empfangsversuch 1 noch nicht starten."
        '
        'btnConfirmSandingNbr
        '
        Me.btnConfirmSandingNbr.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConfirmSandingNbr.Location = New System.Drawing.Point(513, 110)
        Me.btnConfirmSandingNbr.Name = "btnConfirmSandingNbr"
        Me.btnConfirmSandingNbr.Size = New System.Drawing.Size(160, 64)
        Me.btnConfirmSandingNbr.TabIndex = 4
        Me.btnConfirmSandingNbr.Text = "2 Schicken"
        Me.btnConfirmSandingNbr.UseVisualStyleBackColor = True
        '
        'lblSandingConfirmRslt
        '
        Me.lblSandingConfirmRslt.AutoSize = True
        Me.lblSandingConfirmRslt.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSandingConfirmRslt.Location = New System.Drawing.Point(103, 261)
        Me.lblSandingConfirmRslt.Name = "lblSandingConfirmRslt"
        Me.lblSandingConfirmRslt.Size = New System.Drawing.Size(153, 20)
        Me.lblSandingConfirmRslt.TabIndex = 5
        Me.lblSandingConfirmRslt.Tag = ""
        Me.lblSandingConfirmRslt.Text = "Sandnummer Status:"
        '
        'btnExit
        '
        Me.btnExit.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(513, 278)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(160, 64)
        Me.btnExit.TabIndex = 6
        Me.btnExit.Text = "Verlassen"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'lblErrorNbr
        '
        Me.lblErrorNbr.AutoSize = True
        Me.lblErrorNbr.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErrorNbr.Location = New System.Drawing.Point(103, 345)
        Me.lblErrorNbr.Name = "lblErrorNbr"
        Me.lblErrorNbr.Size = New System.Drawing.Size(81, 20)
        Me.lblErrorNbr.TabIndex = 7
        Me.lblErrorNbr.Tag = ""
        Me.lblErrorNbr.Text = "Error Code:"
        '
        'lblErrorMsg
        '
        Me.lblErrorMsg.AutoSize = True
        Me.lblErrorMsg.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErrorMsg.Location = New System.Drawing.Point(103, 389)
        Me.lblErrorMsg.Name = "lblErrorMsg"
        Me.lblErrorMsg.Size = New System.Drawing.Size(121, 20)
        Me.lblErrorMsg.TabIndex = 8
        Me.lblErrorMsg.Tag = ""
        Me.lblErrorMsg.Text = "Error Message:"
        '
        'lblErrType
        '
        Me.lblErrType.AutoSize = True
        Me.lblErrType.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErrType.Location = New System.Drawing.Point(103, 301)
        Me.lblErrType.Name = "lblErrType"
        Me.lblErrType.Size = New System.Drawing.Size(90, 20)
        Me.lblErrType.TabIndex = 9
        Me.lblErrType.Tag = ""
        Me.lblErrType.Text = "Error Type:"
        '
        'lblErrTypeRslt
        '
        Me.lblErrTypeRslt.AutoSize = True
        Me.lblErrTypeRslt.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErrTypeRslt.Location = New System.Drawing.Point(199, 301)
        Me.lblErrTypeRslt.Name = "lblErrTypeRslt"
        Me.lblErrTypeRslt.Size = New System.Drawing.Size(48, 20)
        Me.lblErrTypeRslt.TabIndex = 10
        Me.lblErrTypeRslt.Tag = ""
        Me.lblErrTypeRslt.Text = "Type: "
        '
        'lblErrorNbrRslt
        '
        Me.lblErrorNbrRslt.AutoSize = True
        Me.lblErrorNbrRslt.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErrorNbrRslt.Location = New System.Drawing.Point(199, 345)
        Me.lblErrorNbrRslt.Name = "lblErrorNbrRslt"
        Me.lblErrorNbrRslt.Size = New System.Drawing.Size(48, 20)
        Me.lblErrorNbrRslt.TabIndex = 11
        Me.lblErrorNbrRslt.Tag = ""
        Me.lblErrorNbrRslt.Text = "Type: "
        '
        'lblErrorMsgRslt
        '
        Me.lblErrorMsgRslt.AutoSize = True
        Me.lblErrorMsgRslt.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblErrorMsgRslt.Location = New System.Drawing.Point(230, 389)
        Me.lblErrorMsgRslt.Name = "lblErrorMsgRslt"
        Me.lblErrorMsgRslt.Size = New System.Drawing.Size(48, 20)
        Me.lblErrorMsgRslt.TabIndex = 12
        Me.lblErrorMsgRslt.Tag = ""
        Me.lblErrorMsgRslt.Text = "Type: "
        '
        'lblConfirmationRslt
        '
        Me.lblConfirmationRslt.AutoSize = True
        Me.lblConfirmationRslt.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConfirmationRslt.Location = New System.Drawing.Point(262, 261)
        Me.lblConfirmationRslt.Name = "lblConfirmationRslt"
        Me.lblConfirmationRslt.Size = New System.Drawing.Size(48, 20)
        Me.lblConfirmationRslt.TabIndex = 13
        Me.lblConfirmationRslt.Tag = ""
        Me.lblConfirmationRslt.Text = "Type: "
        '
        'btnClear
        '
        Me.btnClear.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.Location = New System.Drawing.Point(513, 194)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(160, 64)
        Me.btnClear.TabIndex = 14
        Me.btnClear.Text = "Reset"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'lblReaderStatus
        '
        Me.lblReaderStatus.AutoSize = True
        Me.lblReaderStatus.BackColor = System.Drawing.Color.Red
        Me.lblReaderStatus.Font = New System.Drawing.Font("Calibri", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReaderStatus.ForeColor = System.Drawing.Color.White
        Me.lblReaderStatus.Location = New System.Drawing.Point(297, 443)
        Me.lblReaderStatus.Name = "lblReaderStatus"
        Me.lblReaderStatus.Size = New System.Drawing.Size(230, 26)
        Me.lblReaderStatus.TabIndex = 15
        Me.lblReaderStatus.Tag = "RFID-SENSOR: {0}"
        Me.lblReaderStatus.Text = "RFID-SENSOR: UNAVAILABLE"
        '
        'lblReaderState
        '
        Me.lblReaderState.AutoSize = True
        Me.lblReaderState.BackColor = System.Drawing.Color.Red
        Me.lblReaderState.Font = New System.Drawing.Font("Calibri", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReaderState.ForeColor = System.Drawing.Color.White
        Me.lblReaderState.Location = New System.Drawing.Point(595, 443)
        Me.lblReaderState.Name = "lblReaderState"
        Me.lblReaderState.Size = New System.Drawing.Size(231, 26)
        Me.lblReaderState.TabIndex = 16
        Me.lblReaderState.Tag = "READER STATUS: {0}"
        Me.lblReaderState.Text = "READER STATUS: UNAVAILABLE"
        '
        'btnWrite
        '
        Me.btnWrite.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnWrite.Location = New System.Drawing.Point(747, 301)
        Me.btnWrite.Name = "btnWrite"
        Me.btnWrite.Size = New System.Drawing.Size(110, 28)
        Me.btnWrite.TabIndex = 17
        Me.btnWrite.Text = "Write Tag"
        Me.btnWrite.UseVisualStyleBackColor = True
        Me.btnWrite.Visible = False
        '
        'txtValToWrite
        '
        Me.txtValToWrite.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtValToWrite.Location = New System.Drawing.Point(721, 269)
        Me.txtValToWrite.Name = "txtValToWrite"
        Me.txtValToWrite.Size = New System.Drawing.Size(136, 26)
        Me.txtValToWrite.TabIndex = 18
        Me.txtValToWrite.Visible = False
        '
        'lblSAPStatus
        '
        Me.lblSAPStatus.AutoSize = True
        Me.lblSAPStatus.BackColor = System.Drawing.Color.Red
        Me.lblSAPStatus.Font = New System.Drawing.Font("Calibri", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSAPStatus.ForeColor = System.Drawing.Color.White
        Me.lblSAPStatus.Location = New System.Drawing.Point(12, 443)
        Me.lblSAPStatus.Name = "lblSAPStatus"
        Me.lblSAPStatus.Size = New System.Drawing.Size(204, 26)
        Me.lblSAPStatus.TabIndex = 19
        Me.lblSAPStatus.Tag = "SAP STATUS: {0}"
        Me.lblSAPStatus.Text = "SAP STATUS: UNAVAILABLE"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(869, 478)
        Me.Controls.Add(Me.lblSAPStatus)
        Me.Controls.Add(Me.txtValToWrite)
        Me.Controls.Add(Me.btnWrite)
        Me.Controls.Add(Me.lblReaderState)
        Me.Controls.Add(Me.lblReaderStatus)
        Me.Controls.Add(Me.btnClear)
        Me.Controls.Add(Me.lblConfirmationRslt)
        Me.Controls.Add(Me.lblErrorMsgRslt)
        Me.Controls.Add(Me.lblErrorNbrRslt)
        Me.Controls.Add(Me.lblErrTypeRslt)
        Me.Controls.Add(Me.lblErrType)
        Me.Controls.Add(Me.lblErrorMsg)
        Me.Controls.Add(Me.lblErrorNbr)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.lblSandingConfirmRslt)
        Me.Controls.Add(Me.btnConfirmSandingNbr)
        Me.Controls.Add(Me.lblGetSandRueckStatus)
        Me.Controls.Add(Me.btnGetSandRueck)
        Me.Controls.Add(Me.txtBarCode)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Yardstick Robot Send Sanding Program"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents txtBarCode As TextBox
    Friend WithEvents btnGetSandRueck As Button
    Friend WithEvents lblGetSandRueckStatus As Label
    Friend WithEvents btnConfirmSandingNbr As Button
    Friend WithEvents lblSandingConfirmRslt As Label
    Friend WithEvents btnExit As Button
    Friend WithEvents lblErrorNbr As Label
    Friend WithEvents lblErrorMsg As Label
    Friend WithEvents lblErrType As Label
    Friend WithEvents lblErrTypeRslt As Label
    Friend WithEvents lblErrorNbrRslt As Label
    Friend WithEvents lblErrorMsgRslt As Label
    Friend WithEvents lblConfirmationRslt As Label
    Friend WithEvents btnClear As Button
    Friend WithEvents lblReaderStatus As Label
    Friend WithEvents lblReaderState As Label
    Friend WithEvents btnWrite As Button
    Friend WithEvents txtValToWrite As TextBox
    Friend WithEvents lblSAPStatus As System.Windows.Forms.Label
End Class
End Namespace
