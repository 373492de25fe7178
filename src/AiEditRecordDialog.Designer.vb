Partial Class AiEditRecordDialog

	Private ReadOnly editor As New TextBox()
	Private ReadOnly cboAnswer As New ComboBox()

End Class
