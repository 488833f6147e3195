Partial Class ОкноВопроса

	Private ReadOnly _вопрос As System.Windows.Forms.Label = New System.Windows.Forms.Label()
	Private ReadOnly _панельВвода As System.Windows.Forms.Panel = New System.Windows.Forms.Panel()
	Private ReadOnly _кнДалее As System.Windows.Forms.Button = New System.Windows.Forms.Button()
	Private ReadOnly _кнОтмена As System.Windows.Forms.Button = New System.Windows.Forms.Button()
	Private ReadOnly _кнФорма As System.Windows.Forms.Button = New System.Windows.Forms.Button()

End Class
