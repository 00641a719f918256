' Adds public integer constants to the partial Service1 Windows service class; as Const values,
' they are fixed at compile time.
Option Explicit On
Imports System.Data.Common
Imports GalriVex.DAL
Imports GalriVex.DAL.Common

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

    'Datasets

    Public Const DOOR_UNLOCK_ALL_PANELS As Integer = 17
    Public Const SETPANEL_AUTOCOLLECTACTIVITIES As Integer = 29
    Public Const SETPANEL_SETREADERACCESSMODES As Integer = 33

End Class
