Namespace BQExpenseLog
	Public Enum DataBaseType
		MSAccess
		SQL
		MSDE
		Oracle
	End Enum

End Namespace
