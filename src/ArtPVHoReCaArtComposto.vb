' Reads and writes the rows of a composite HoReCa article at a point of sale. Each row links a
' parent article (IDPV, IDArt), under a submenu code and row number, to an entity whose kind is
' given by TipoEntitaAnag. Lists and single lookups read the view, while inserts go through a
' stored procedure and deletes and counts hit the base table. The ArtHoReCaArtComposto structure
' carries one row between the database, DataRows and callers, and Item2DataRow and DataRow2Item
' convert in both directions. Each instance owns the SqlConnection opened by its constructor and
' releases it on Dispose.
Imports TPCommonDB
Imports TPCommonDB.MSSqlServer


Public Class ArtPVHoReCaArtComposto
  Implements IDisposable


  '--------------------------------------------------------
  Public Enum TipoEntitaAnag
    ''' <summary>
    ''' The numeric values are what the CodTipoEntitaAnag column and the Codice lookups hold, since
    ''' the code writes them as number strings, so renumbering them changes stored meaning.
    ''' </summary>
    Articolo = 1
    Variante = 2
    ScalaCoperto = 3
  End Enum
  ''' <summary>
  ''' One composite row. The first seven fields map to table columns, while CodArt, DescrArt and
  ''' CodTipoVariante are never read from the database by this class and must be filled by the
  ''' caller.
  ''' </summary>
  Public Structure ArtHoReCaArtComposto
    Public IDPV As Integer
    Public IDArt As Integer
    Public NumRiga As Integer
    Public CodTipoEntitaAnag As TipoEntitaAnag
    Public IDEntitaAnag As Integer
    Public CodSottoMenu As Byte
    Public TimeStamp As Object

    Public CodArt As String
    Public DescrArt As String
    Public CodTipoVariante As Articoli.HoReCaTipoVar

    ''' <summary>
    ''' Assegna valori di default alla struttura
    ''' </summary>
    Public Sub SetDefault()
      ' -1 marks an identifier not yet set; GetItem returns these values unchanged when no row
      ' matches, so callers can test IDPV to tell whether the item exists.
      IDPV = -1
      IDArt = -1
      NumRiga = 1
      CodTipoEntitaAnag = TipoEntitaAnag.Articolo
      IDEntitaAnag = -1
      CodSottoMenu = 0
      TimeStamp = Nothing

      CodArt = String.Empty
      DescrArt = String.Empty
      CodTipoVariante = Articoli.HoReCaTipoVar.Nessuno
    End Sub
  End Structure

  '--------------------------------------------------------
  Public Const TableName As String = "Articolo_PuntoVendita_HoReCaArtComposto"
  ''' <summary>
  ''' Reads go through the view; AddItem, ClearAllRows and Count address the table or its procedure
  ''' instead.
  ''' </summary>
  Public Const ViewName As String = "viewArticolo_PuntoVendita_HoReCaArtComposto"
  '--------------------------------------------------------
  Public Const TableField_IDPV As String = "IDPV"
  Public Const TableField_IDArt As String = "IDArt"
  Public Const TableField_NumRiga As String = "NumRiga"
  Public Const TableField_CodTipoEntitaAnag As String = "CodTipoEntitaAnag"
  Public Const TableField_IDEntitaAnag As String = "IDEntitaAnag"
  Public Const TableField_CodSottoMenu As String = "CodSottoMenu"
  Public Const TableField_TimeStampCol As String = "TimeStampCol"
  Public Const TableField_DescrTipoEntitaAnag As String = "DescrTipoEntitaAnag"
  Public Const TableField_CodArtPadre As String = "CodArtPadre"
  Public Const TableField_CodArt As String = "CodArt"
  Public Const TableField_DescrArt As String = "DescrArt"
  Public Const TableField_CodVariante As String = "CodVariante"
  Public Const TableField_CodPV As String = "CodPV"


  '--------------------------------------------------------
  Public Const CaptionField_CodArt As String = "Cod. Art."
  Public Const CaptionField_DescrArt As String = "Descr. Art."

  '--------------------------------------------------------
  Private _DBConn As SqlClient.SqlConnection = Nothing
  '--------------------------------------------------------
  Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti
  '------------------------------------------------------------------------------------------
  Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
    ' {0} becomes the column list or *, and {1} becomes the view. For example, Fields
    ' {"IDArt","NumRiga"} with Sort "NumRiga" gives SELECT IDArt,NumRiga FROM
    ' viewArticolo_PuntoVendita_HoReCaArtComposto ORDER BY NumRiga. Filter and Sort are appended
    ' verbatim, so they must be SQL fragments over view columns.
    Dim StrSQL As String = "SELECT {0} FROM {1}"
    Dim msSQLSrv As New MSSqlServer
    '
    If Fields Is Nothing OrElse Fields.Length.Equals(0) Then
      StrSQL = String.Format(StrSQL, "*", ViewName)
    Else
      StrSQL = String.Format(StrSQL, String.Join(",", Fields), ViewName)
    End If
    '
    If Not String.IsNullOrWhiteSpace(Filter) Then
      StrSQL &= " WHERE " & Filter
    End If
    If Not String.IsNullOrWhiteSpace(Sort) Then
      StrSQL &= " ORDER BY " & Sort
    End If
    ' The four names passed along are the same four columns GetItem uses to identify a single row.
    Return msSQLSrv.GetDataTable(StrSQL, _DBConn, New String() {TableField_IDPV, TableField_IDArt, TableField_CodSottoMenu, TableField_NumRiga}, 360)
  End Function
  '------------------------------------------------------------------------------------------
  Public Function GetItem(ByVal IDPV As Integer, IDArt As Integer, CodSottoMenu As Byte, NumRiga As Integer) As ArtHoReCaArtComposto
    ' A row is identified by all four values together; CodSottoMenu is a Byte, so submenu codes
    ' run from 0 to 255.
    Dim StrSQL As String = String.Format("SELECT * FROM {0} WHERE IDPV = {1} AND IDArt = {2} AND CodSottoMenu = {3} AND NumRiga = {4}", ViewName, IDPV, IDArt, CodSottoMenu, NumRiga)
    Dim ItemReader As SqlClient.SqlDataReader

    Dim msSQLSrv As New MSSqlServer
    Dim ReturnValue As ArtHoReCaArtComposto
    '
    ReturnValue.SetDefault()

    ItemReader = msSQLSrv.ExecuteReader(StrSQL, _DBConn, CommandBehavior.SingleResult, 360)
    ' Only the first row is read, and the stored number for the entity kind is converted to the
    ' enum on assignment. CodArt, DescrArt and CodTipoVariante are not taken from the reader and
    ' keep their defaults.
    If ItemReader.Read Then
      ReturnValue.IDPV = ItemReader(TableField_IDPV)
      ReturnValue.IDArt = ItemReader(TableField_IDArt)
      ReturnValue.NumRiga = ItemReader(TableField_NumRiga)
      ReturnValue.CodTipoEntitaAnag = ItemReader(TableField_CodTipoEntitaAnag)
      ReturnValue.IDEntitaAnag = ItemReader(TableField_IDEntitaAnag)
      ReturnValue.CodSottoMenu = ItemReader(TableField_CodSottoMenu)
      ReturnValue.TimeStamp = ItemReader(TableField_TimeStampCol)
    End If
    ' An open reader blocks further commands on the same connection unless multiple active result
    ' sets are enabled, so it is closed before returning.
    ItemReader.Close()
    Return ReturnValue
  End Function
  '------------------------------------------------------------------------------------------
  Public Sub AddItem(ByRef Item As ArtHoReCaArtComposto)
    Dim StrSQL As String = "uspInsArtPVHoReCaArtComposto"
    ' The call object is built with the timestamp parameter name so it can hand back the
    ' TimeStampCol value, which is copied into Item.TimeStamp afterwards; Item is ByRef for that
    ' reason.
    Dim CallSP As New StoredProcedureProperty(StrSQL, "@" & TableField_TimeStampCol, Nothing)
    Dim msSQLSrv As New MSSqlServer

    '--- @ParametersName = (-)
    CallSP.ParametersName = New String() {"@" & TableField_IDPV, "@" & TableField_IDArt, "@" & TableField_NumRiga,
                                          "@" & TableField_CodTipoEntitaAnag,
                                          "@" & TableField_IDEntitaAnag,
                                          "@" & TableField_CodSottoMenu,
                                          "@" & TableField_TimeStampCol
                                          }

    '--- @ParametersValue = (-)
    CallSP.ParametersValue = New Object() {Item.IDPV, Item.IDArt, Item.NumRiga,
                                           Item.CodTipoEntitaAnag.ToString("D"),
                                           Item.IDEntitaAnag,
                                           Item.CodSottoMenu,
                                           Nothing
                                          }
    ' After this call the caller's Item carries the new timestamp; the other fields are sent as
    ' given.
    msSQLSrv.ExecStoredProcedure(CallSP, _DBConn)
    Item.TimeStamp = CallSP.TimeStampFieldValue
  End Sub
  '------------------------------------------------------------------------------------------
  Public Sub ClearAllRows(ByVal IDPV As Integer, IDArt As Integer)
    ' Removes every composite row of the article at that point of sale, whatever its submenu or
    ' row number.
    Dim StrSQL As String = String.Format("DELETE FROM {0} WHERE IDPV = {1} AND IDArt = {2}", TableName, IDPV, IDArt)
    Dim msSQLSrv As New MSSqlServer

    msSQLSrv.ExecuteNonQuery(StrSQL, _DBConn, 30)
  End Sub
  '------------------------------------------------------------------------------------------
  Public Sub Item2DataRow(ByVal Item As ArtHoReCaArtComposto, ByRef ItemRow As DataRow, HoReCaTipoEntitaAng As DataTable, HoReCaTipoVar As DataTable)
    ' Copies the item into a grid row and builds DescrTipoEntitaAnag from the two lookup tables,
    ' each expected to have Codice and Descrizione columns.
    Dim Filter As String

    ItemRow(TableField_IDPV) = Item.IDPV
    ItemRow(TableField_IDArt) = Item.IDArt
    ItemRow(TableField_NumRiga) = Item.NumRiga
    ItemRow(TableField_CodTipoEntitaAnag) = Item.CodTipoEntitaAnag.ToString("D")
    ItemRow(TableField_IDEntitaAnag) = Item.IDEntitaAnag
    ItemRow(TableField_CodSottoMenu) = Item.CodSottoMenu

    ItemRow(TableField_CodArt) = Item.CodArt
    ItemRow(TableField_DescrArt) = Item.DescrArt

    ' For a Variante item the filter becomes "Codice = 2", and the second lookup appends " - "
    ' plus the variant type description. If a lookup finds no matching row, indexing the empty
    ' Select result raises an exception.
    Filter = String.Concat("Codice", " = ", Item.CodTipoEntitaAnag.ToString("D"))
    ItemRow(TableField_DescrTipoEntitaAnag) = HoReCaTipoEntitaAng.Select(Filter)(0)("Descrizione").ToString
    If Item.CodTipoEntitaAnag = TipoEntitaAnag.Variante Then
      Filter = String.Concat("Codice", " = ", Item.CodTipoVariante.ToString("D"))
      ItemRow(TableField_DescrTipoEntitaAnag) = ItemRow(TableField_DescrTipoEntitaAnag).ToString & " - " & HoReCaTipoVar.Select(Filter)(0)("Descrizione").ToString
    End If

  End Sub
  '------------------------------------------------------------------------------------------
  Public Function DataRow2Item(ByVal ItemRow As DataRow) As ArtHoReCaArtComposto
    ' Reads only the six key and link columns. CodArt, DescrArt, TimeStamp and CodTipoVariante
    ' keep their defaults, so a round trip through Item2DataRow loses the display fields.
    Dim ReturnValue As ArtHoReCaArtComposto
    '
    ReturnValue.SetDefault()

    ReturnValue.IDPV = ItemRow(TableField_IDPV)
    ReturnValue.IDArt = ItemRow(TableField_IDArt)
    ReturnValue.NumRiga = ItemRow(TableField_NumRiga)
    ReturnValue.CodTipoEntitaAnag = ItemRow(TableField_CodTipoEntitaAnag)
    ReturnValue.IDEntitaAnag = ItemRow(TableField_IDEntitaAnag)
    ReturnValue.CodSottoMenu = ItemRow(TableField_CodSottoMenu)

    Return ReturnValue
  End Function
  '------------------------------------------------------------------------------------------
  Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
    ' Counts the base table, not the view, so a Filter must refer only to table columns.
    Dim StrSQL As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)

    If Not String.IsNullOrWhiteSpace(Filter) Then
      StrSQL &= " WHERE " & Filter
    End If
    '
    Return (New MSSqlServer).ExecuteScalar(StrSQL, _DBConn)
  End Function
  '-----------------------------------------------------------------------
  Public Sub New(ByVal DBParams As DBParameters)
    ' Opens the connection that the instance keeps for every query until Dispose.
    Dim SQLServer As New MSSqlServer

    '--- Connessione al DB
    _DBConn = SQLServer.OpenDBConn(DBParams, 400, 120)
  End Sub
  '-----------------------------------------------------------------------
  Public Sub New()
    '--- Connessione al DB (in modo provvisorio senza connessione)
    _DBConn = Nothing
  End Sub

  '=======================================================================
#Region " IDisposable Support "
  '-----------------------------------------------------------------------
  ' IDisposable
  '-----------------------------------------------------------------------
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' The connection is released only when called through Dispose(). disposedValue is set on every
    ' call, so later calls do nothing.
    If Not Me.disposedValue Then
      If disposing Then
        If _DBConn IsNot Nothing Then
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
    ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
    Dispose(True)
    ' Tells the runtime that no finalizer needs to run for this instance once it has been disposed
    ' explicitly.
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class
