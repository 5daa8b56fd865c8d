Namespace BQExpenseLog
	Public Enum DataBaseType
		MSAccess
		SQL
		' SQL Server reached through SqlClient, the name the service passes: the same as SQL.
		SqlClient = SQL
		MSDE
		Oracle
	End Enum

End Namespace
