' Holds one compliance-copy rule as a condition, an action and an exception, each an Integer type
' code with a String argument, plus a position id; CRules.ReadSettingsFromXML creates and fills
' it.
Namespace ComplianceCopiesShared

    Public Class CRule
		''' <summary>
		''' Set by ReadSettingsFromXML to the rule's 1-based position in the settings file, so the
		''' first rule gets 1.
		''' </summary>
		Dim m_conditionId As Integer
		Dim m_conditionType As Integer
		Dim m_conditionValue As String
		''' <summary>
		''' Kept as a plain Integer, so any number is accepted here; CRules.FetchActionTypeText
		''' shows every value but 2 as CC.
		''' </summary>
		Dim m_actionType As Integer
		Dim m_actionValue As String
		Dim m_exceptionType As Integer
		Dim m_exceptionValue As String

		Public Property ConditionId() As Integer
			Get
				Return m_conditionId
			End Get
			Set(ByVal value As Integer)
				m_conditionId = value
			End Set
		End Property

		Public Property ConditionType() As Integer
			Get
				Return m_conditionType
			End Get
			Set(ByVal value As Integer)
				m_conditionType = value
			End Set
		End Property

		Public Property ConditionValue() As String
			Get
				Return m_conditionValue
			End Get
			Set(ByVal value As String)
				m_conditionValue = value
			End Set
		End Property

		Public Property ActionType() As Integer
			Get
				Return m_actionType
			End Get
			Set(ByVal value As Integer)
				m_actionType = value
			End Set
		End Property

		Public Property ActionValue() As String
			Get
				Return m_actionValue
			End Get
			Set(ByVal value As String)
				m_actionValue = value
			End Set
		End Property

		Public Property ExceptionType() As Integer
			Get
				Return m_exceptionType
			End Get
			Set(ByVal value As Integer)
				m_exceptionType = value
			End Set
		End Property

		Public Property ExceptionValue() As String
			Get
				Return m_exceptionValue
			End Get
			Set(ByVal value As String)
				m_exceptionValue = value
			End Set
		End Property


	End Class

End Namespace
