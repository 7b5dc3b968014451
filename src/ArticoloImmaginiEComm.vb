Imports System.Data.SqlClient

Public Class ArticoloImmaginiEComm
    Implements IDisposable


#Region " Properties "


    Private _DBConn As SqlConnection = Nothing

#End Region

#Region " Costants "

    Public Const TableName As String = "Articolo_ECommImg"

    Public Const ViewName As String = "viewArticolo_ECommImg"

    Public Const TableField_ID As String = "IDArtECommImg"

    Public Const TableField_IDArt As String = "IDArt"

    Public Const TableField_PathImmagine As String = "PathImmagine"

    Public Const TableField_FLImgToEcomm As String = "FLImgToEcomm"

    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    'campi “calcolati”
    Public Const TableField_CodArt As String = "CodArt"


#End Region

#Region " Structures "

    Public Structure ArticoloImmagineEComm
        Public ID As Long
        Public IDArt As Integer
        Public PathImmagine As String
        Public FLImgToEComm As Boolean
        Public TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            PathImmagine = String.Empty
            FLImgToEComm = False
            TimeStamp = Nothing
        End Sub

    End Structure


#End Region

#Region " Methods "

    Public Sub AddItem(ByRef Item As ArticoloImmagineEComm)

        'Creo l'oggetto che contiene le informazioni per chiamare la Stored Procedure
        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspInsArtECommImg", "@TimeStampCol", "@IDArtECommImg")

        'setta i paramentri della stored 
        SPInfo.ParametersName = {"@IDArt", "@PathImmagine", "@FLImgToEcomm", "@TimeStampCol", "@IDArtECommImg"}

        SPInfo.ParametersValue = {Item.IDArt, Item.PathImmagine, Item.FLImgToEComm, Nothing, -1L}
        Dim SQLSrv As New TPCommonDB.MSSqlServer
        SQLSrv.ExecStoredProcedure(SPInfo, _DBConn)

        'setta le informazioni di ritorno
        Item.ID = SPInfo.IDFieldValue
        Item.TimeStamp = SPInfo.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As ArticoloImmagineEComm)

        'Creo l'oggetto che contiene le informazioni per chiamare la Stored Procedure
        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspUpdArtImgEComm", "@TimeStampCol")

        'setta i paramentri della stored 
        SPInfo.ParametersName = {"@IDArtECommImg", "@IDArt", "@PathImmagine", "@FLImgToEcomm", "@OriginalTimeStampCol", "@TimeStampCol"}
        SPInfo.ParametersValue = {Item.ID, Item.IDArt, Item.PathImmagine, Item.FLImgToEComm, Item.TimeStamp, Nothing}
        Dim SQLSrv As New TPCommonDB.MSSqlServer
        SQLSrv.ExecStoredProcedure(SPInfo, _DBConn)

        'setta le informazioni di ritorno
        Item.TimeStamp = SPInfo.TimeStampFieldValue

    End Sub

    Public Sub DelItem(ByRef Item As ArticoloImmagineEComm)

        'Creo l'oggetto che contiene le informazioni per chiamare la Stored Procedure
        Dim SPInfo As New TPCommonDB.MSSqlServer.StoredProcedureProperty("uspDelArtImgEComm")

        'setta i paramentri della stored 
        SPInfo.ParametersName = {"@IDArtECommImg", "@TimeStampCol"}
        SPInfo.ParametersValue = {Item.ID, Item.TimeStamp}
        Dim SQLSrv As New TPCommonDB.MSSqlServer
        SQLSrv.ExecStoredProcedure(SPInfo, _DBConn)

    End Sub

    Public Function GetItem(ByVal IDArtECommImg As Long) As ArticoloImmagineEComm

        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE IDArtECommImg = {1}", TableName, IDArtECommImg)
        Dim SQLReader As SqlDataReader
        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        SQLReader = SQLTPServer.ExecuteReader(SQLQuery, _DBConn)

        'Dichiara la struttura che conterrà i dati
        Dim NewItem As New ArticoloImmagineEComm
        NewItem.SetDefault()

        'Legge i dati 
        If SQLReader.Read Then
            NewItem.ID = SQLReader(TableField_ID)
            NewItem.IDArt = SQLReader(TableField_IDArt)
            NewItem.PathImmagine = SQLReader(TableField_PathImmagine).ToString()
            NewItem.FLImgToEComm = SQLReader(TableField_FLImgToEcomm)
            NewItem.TimeStamp = SQLReader(TableField_TimeStampCol)
        End If

        'Chiude il SQLReader
        SQLReader.Close()

        Return NewItem

    End Function

    Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQLQuery As String = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
            SQLQuery = String.Format(SQLQuery, "*", ViewName)
        Else
            SQLQuery = String.Format(SQLQuery, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQLQuery = SQLQuery & " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQLQuery = SQLQuery & " ORDER BY " & Sort

        'Esegue la query e torna i dati
        Dim SQLTPServer As New TPCommonDB.MSSqlServer
        Return SQLTPServer.GetDataTable(SQLQuery, _DBConn, TableField_ID)

    End Function

    Public Sub New(ByVal DBParams As TPCommonDB.MSSqlServer.DBParameters)

        Dim SQLServer As New TPCommonDB.MSSqlServer
        _DBConn = SQLServer.OpenDBConn(DBParams, 400)

    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn IsNot Nothing Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
