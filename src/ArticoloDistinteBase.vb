Imports TPCommonDB
Imports TPCommonDB.MSSqlServer
Imports ZenraVia.Articoli.Articoli
''' <summary>
''' Data access for Articolo_DistintaBase rows: load, insert, update, delete, list, convert to and
''' from DataRow, and validate. The connection is shared by all methods. It is opened by
''' New(DBParams), or left Nothing by New() until InitDBConn opens it.
''' </summary>
Public Class ArticoloDistinteBase
    Implements IDisposable

#Region "Variabili private"

    ''' <summary>
    ''' Stays Nothing for an instance built with the parameterless New until InitDBConn is called.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

#End Region

#Region "Enumerators"


#End Region

#Region "Constants"

    Public Const TableName As String = "Articolo_DistintaBase"
    Public Const ViewName As String = "viewArticolo_DistintaBase"

    Public Const TableField_ID As String = "IDArtDistintaBase"
    Public Const TableField_IDArt As String = "IDArt"
    Public Const TableField_Codice As String = "Codice"
    Public Const TableField_Descrizione As String = "Descrizione"
    Public Const TableField_Quantita As String = "Quantita"
    Public Const TableField_Tempo As String = "Tempo"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"

    Public Const TableField_CodArt As String = "CodArt"
    Public Const TableField_DescrArt As String = "DescrArt"

    Public Const TableField_SiglaUM As String = "SiglaUM"

    Public Const TableField_DescrEstesa As String = "DescrEstesa"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Gives an instance built with New() a working connection, using the same arguments as the
    ''' other constructor.
    ''' </summary>
    Public Sub InitDBConn(ByVal DBParams As DBParameters)

        Dim DM As New MSSqlServer

        _DBConn = DM.OpenDBConn(DBParams, 400, 120)
    End Sub

    ''' <summary>
    ''' Convert.ToString turns both Nothing (no row) and DBNull into an empty string, so a missing
    ''' item yields "". The Trim removes padding from the stored code.
    ''' </summary>
    Public Function GetItemCode(ByVal IDArtDistintaBase As Integer) As String
        Dim SQLQuery As String
        SQLQuery = String.Format("SELECT TOP 1 Codice FROM Articolo_DistintaBase WHERE IDArtDistintaBase = {0}", IDArtDistintaBase)

        Dim DM As New MSSqlServer
        Dim SQLScalar
        SQLScalar = DM.ExecuteScalar(SQLQuery, _DBConn)

        Dim Result As String = Convert.ToString(SQLScalar).Trim

        Return Result

    End Function

    ''' <summary>
    ''' No return type is declared, so the result is Object: the raw scalar from the helper. It can
    ''' supply the current timestamp that UpdItem and DelItem send as the original.
    ''' </summary>
    Public Function GetItemTimeStamp(ByVal IDArtDistintaBase As Integer)
        Dim SQLQuery As String
        SQLQuery = String.Format("SELECT TOP 1 TimeStampCol FROM {0} WHERE IDArtDistintaBase = {1}", TableName, IDArtDistintaBase)

        Dim DM As New MSSqlServer
        Return DM.ExecuteScalar(SQLQuery, _DBConn)

    End Function

    ''' <summary>
    ''' SetDefault runs first, so a missing row returns ID = -1. CodArt, DescrArt and CodTipoVendArt
    ''' are not read here and keep their defaults, even though the view constants exist. ID, IDArt,
    ''' Quantita, Tempo and TimeStamp are assigned directly and so must not be NULL.
    ''' </summary>
    Public Function GetItem(ByVal IDArtDistintaBase As Integer) As ArticoloDistintaBase
        Dim SQLQuery As String
        SQLQuery = String.Format("SELECT * FROM {0} WHERE IDArtDistintaBase = {1}", ViewName, IDArtDistintaBase)

        Dim DM As New MSSqlServer
        Dim DRItem As SqlClient.SqlDataReader
        DRItem = DM.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Item As ArticoloDistintaBase
        Item = New ArticoloDistintaBase
        Item.SetDefault()
        If DRItem.Read() Then
            Item.ID = DRItem(TableField_ID)
            Item.IDArt = DRItem(TableField_IDArt)
            Item.Codice = DRItem(TableField_Codice).ToString
            Item.Quantita = DRItem(TableField_Quantita)
            Item.Tempo = DRItem(TableField_Tempo)
            Item.Nota = DRItem(TableField_Nota).ToString

            'CAMPI AGGIUNTIVI
            Item.Descrizione = DRItem(TableField_Descrizione).ToString

            Item.TimeStamp = DRItem(TableField_TimeStampCol)
        End If
        DRItem.Close()

        Return Item
    End Function

    ''' <summary>
    ''' Same parallel-array and ByRef pattern as ArticoliFornPV.AddItem. The Nothing and -1 fill the
    ''' output slots for the new timestamp and ID, which are copied back into Item.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ArticoloDistintaBase)
        Dim SPP As New StoredProcedureProperty("uspInsArtDistintaBase", "@TimeStampCol", "@IDArtDistintaBase")
        SPP.ParametersName = {"@IDArt", "@Codice", "@Descrizione", "@Quantita", "@Tempo", "@Nota", "@TimeStampCol", "@IDArtDistintaBase"}
        SPP.ParametersValue = {Item.IDArt, Item.Codice, Item.Descrizione, Item.Quantita, Item.Tempo, Item.Nota, Nothing, -1}

        Dim DM As New MSSqlServer
        DM.ExecStoredProcedure(SPP, _DBConn, ReturnValueType.NoReturnValue, 360)
        Item.ID = SPP.IDFieldValue
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As ArticoloDistintaBase)
        Dim SPP As New StoredProcedureProperty("uspUpdArtDistintaBase", "@TimeStampCol")
        SPP.ParametersName = {"@IDArtDistintaBase", "@IDArt", "@Codice", "@Descrizione", "@Quantita", "@Tempo", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        SPP.ParametersValue = {Item.ID, Item.IDArt, Item.Codice, Item.Descrizione, Item.Quantita, Item.Tempo, Item.Nota, Item.TimeStamp, Nothing}

        Dim DM As New MSSqlServer
        DM.ExecStoredProcedure(SPP, _DBConn, ReturnValueType.NoReturnValue, 360)
        Item.TimeStamp = SPP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Sends the key and the timestamp the caller holds. Item itself is not changed, so it keeps
    ''' its ID and timestamp after the call.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ArticoloDistintaBase)
        Dim SPP As New StoredProcedureProperty("uspDelArtDistintaBase")
        SPP.ParametersName = {"@IDArtDistintaBase", "@TimeStampCol"}
        SPP.ParametersValue = {Item.ID, Item.TimeStamp}

        Dim DM As New MSSqlServer
        DM.ExecStoredProcedure(SPP, _DBConn, ReturnValueType.NoReturnValue, 360)
    End Sub


    ''' <summary>
    ''' Same query building as ArticoliFornPV.ItemList. Filter and Sort are appended as raw SQL, and
    ''' an empty Fields selects all columns of the view.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
        Dim SQL As String = "SELECT {0} FROM {1}"
        If (Fields Is Nothing) OrElse (Fields.Length.Equals(0)) Then
            SQL = String.Format(SQL, "*", ViewName)
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        End If
        If Not String.IsNullOrWhiteSpace(Filter) Then SQL &= " WHERE " & Filter
        If Not String.IsNullOrWhiteSpace(Sort) Then SQL &= " ORDER BY " & Sort

        Dim DM As New MSSqlServer
        Return DM.GetDataTable(SQL, _DBConn, TableField_ID, 360)
    End Function

    ''' <summary>
    ''' Copies the seven editable fields into the row, which must already have those columns, for
    ''' example a row from ItemList with all fields. TimeStamp and the view-only columns are not
    ''' written.
    ''' </summary>
    Public Sub Item2DataRow(ByVal Item As ArticoloDistintaBase, ByRef ItemRow As DataRow)
        ItemRow.Item(TableField_ID) = Item.ID
        ItemRow.Item(TableField_IDArt) = Item.IDArt
        ItemRow.Item(TableField_Codice) = Item.Codice
        ItemRow.Item(TableField_Descrizione) = Item.Descrizione
        ItemRow.Item(TableField_Quantita) = Item.Quantita
        ItemRow.Item(TableField_Tempo) = Item.Tempo
        ItemRow.Item(TableField_Nota) = Item.Nota
    End Sub

    ''' <summary>
    ''' The reverse of Item2DataRow. Only Nota is trimmed, and TimeStamp stays Nothing. An item
    ''' built here needs its timestamp set, for example from GetItemTimeStamp, before UpdItem or
    ''' DelItem.
    ''' </summary>
    Public Function DataRow2Item(ByVal ItemRow As DataRow) As ArticoloDistintaBase
        Dim Item As ArticoloDistintaBase
        Item = New ArticoloDistintaBase
        Item.SetDefault()

        ' ID, IDArt, Quantita and Tempo are cast directly, so a row holding DBNull in them fails
        ' conversion.
        Item.ID = ItemRow.Item(TableField_ID)
        Item.IDArt = ItemRow.Item(TableField_IDArt)
        Item.Codice = ItemRow.Item(TableField_Codice).ToString
        Item.Descrizione = ItemRow.Item(TableField_Descrizione).ToString
        Item.Quantita = ItemRow.Item(TableField_Quantita)
        Item.Tempo = ItemRow.Item(TableField_Tempo)
        Item.Nota = ItemRow.Item(TableField_Nota).ToString.Trim

        Return Item
    End Function

    ''' <summary>
    ''' Values are listed in the order CheckItem tests them.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        IDArtErrato
        DescrizioneObbligatoria
    End Enum

    ''' <summary>
    ''' IDArt is tested before Descrizione, so an item failing both reports IDArtErrato. Only -1
    ''' counts as a wrong IDArt. For example, IDArt 5 with Descrizione "  " returns
    ''' DescrizioneObbligatoria.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ArticoloDistintaBase) As CheckItemResult
        Dim Result As CheckItemResult

        If (Item.IDArt.Equals(-1)) Then
            Result = CheckItemResult.IDArtErrato
        ElseIf (String.IsNullOrWhiteSpace(Item.Descrizione)) Then
            Result = CheckItemResult.DescrizioneObbligatoria
        Else
            Result = CheckItemResult.OK
        End If

        Return Result
    End Function
#End Region

#Region "Types"
    ''' <summary>
    ''' A value type, like ArticoloFornPV, so SetDefault is needed after New. CodArt, DescrArt and
    ''' CodTipoVendArt are filled by none of the methods shown here.
    ''' </summary>
    Structure ArticoloDistintaBase
        Public ID As Integer
        Public IDArt As Integer
        Public Codice As String
        Public Descrizione As String
        Public Quantita As Decimal
        Public Tempo As Integer
        Public Nota As String
        Public TimeStamp

        Public CodArt As String
        Public DescrArt As String
        Public CodTipoVendArt As TipoVendArt

        Public Sub SetDefault()
            ID = -1
            IDArt = -1
            Codice = String.Empty
            Descrizione = String.Empty
            ' A newly created component starts at a quantity of one and a Tempo of zero.
            Quantita = 1.0
            Tempo = 0
            Nota = String.Empty
            TimeStamp = Nothing

            CodArt = String.Empty
            DescrArt = String.Empty
            CodTipoVendArt = TipoVendArt.Corpo
        End Sub
    End Structure
#End Region

    Public Sub New(ByVal DBParams As DBParameters)
        Dim DM As New MSSqlServer

        _DBConn = DM.OpenDBConn(DBParams, 400, 120)
    End Sub

    'VErsione da utilizzare solo per comparazione items
    Public Sub New()
        ' Every database method called before InitDBConn passes this Nothing connection to the
        ' helper.
        _DBConn = Nothing
    End Sub


#Region " IDisposable Support "
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls harmless.
        If Not disposedValue Then
            If disposing Then
                ' Rilascio delle componenti e Chiusura di eventuali
                ' connessioni al database

                If (_DBConn IsNot Nothing) Then
                    ' Close, Dispose and then Nothing, so a later pass finds nothing to release.
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If

            End If

        End If
        disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
