' Defines the three data-change modes: insert, update and delete.
Imports System.Windows.Forms
Public Module CommonConstants
Public Enum CRUD_MODE
	INSERT
	UPDATE
	DELETE
End Enum
End Module
