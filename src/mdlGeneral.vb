' Shared globals: the DAO engine and open database used elsewhere, name constants, and VerType,
' which reads the "VerType" app setting.
Option Strict On
Option Explicit On
Imports System.Configuration
Module mdlGeneral
	Public DBEng As DAO.DBEngine
	Public CurrentDB As DAO.Database
	Public Const DATA_STRUCT As String = "DataStruct"
	Public Const UPDATE_DATA As String = "Updatedata"
	Public Const VISTA_DATA As String = "VistaData"
	Public Function VerType() As String
        VerType = ConfigurationSettings.AppSettings("VerType")
	End Function
End Module
