Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Reflection

''' <summary>
''' LINQ to SQL access to the main database (My.Settings.prilerix_cyvirioConnectionString): the
''' receipts table and the stored procedures that the program calls.
''' </summary>
Public Class renteTradbDataContext
    Inherits DataContext

    ''' <summary>
    ''' One AttributeMappingSource serves all instances and builds the mapping from the Table,
    ''' Column, FunctionAttribute and Parameter attributes on the classes and methods below.
    ''' </summary>
    Private Shared ReadOnly mappingSource As MappingSource = New AttributeMappingSource()

    Public Sub New()
        ' The connection string comes from My.Settings directly, not from Program.GstrConnection.
        MyBase.New(My.Settings.prilerix_cyvirioConnectionString, mappingSource)
    End Sub

    Public ReadOnly Property tblDaryafts As Table(Of tblDaryaft)
        Get
            ' Queries over this table become SQL and run against the database only when they are
            ' enumerated.
            Return GetTable(Of tblDaryaft)()
        End Get
    End Property

    <FunctionAttribute(Name:="dbo.ShowCheckDaryafti")>
    Public Function ShowCheckDaryafti(<Parameter(DbType:="NVarChar(50)")> fldShomareSanad As String) As ISingleResult(Of ShowCheckDaryaftiResult)
        ' ExecuteMethodCall reflects on this method's attributes to build the call, so the
        ' signature itself defines it; fldShomareSanad has no Name, so its own name becomes the
        ' SQL parameter name.
        Dim result = ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod(), MethodInfo), fldShomareSanad)
        ' The rows of this result can be enumerated only once.
        Return CType(result.ReturnValue, ISingleResult(Of ShowCheckDaryaftiResult))
    End Function

    <FunctionAttribute(Name:="dbo.InfoPoorsantVizitor")>
    Public Function InfoPoorsantVizitor(<Parameter(Name:="Code", DbType:="NVarChar(50)")> code As String,
                                        <Parameter(Name:="CodePoorsant", DbType:="Int")> ByRef codePoorsant As Integer?,
                                        <Parameter(Name:="CodeSuperVizor", DbType:="NVarChar(50)")> ByRef codeSuperVizor As String,
                                        <Parameter(Name:="CodePoorsantSuperVizor", DbType:="Int")> ByRef codePoorsantSuperVizor As Integer?) As Integer
        ' The ByRef parameters are sent as output parameters, with their current values going in
        ' as input.
        Dim result = ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod(), MethodInfo), code, codePoorsant, codeSuperVizor, codePoorsantSuperVizor)
        ' GetParameterValue takes positions in this method's parameter list, 0 being code, so
        ' reordering the parameters means changing these indexes.
        codePoorsant = CType(result.GetParameterValue(1), Integer?)
        codeSuperVizor = CType(result.GetParameterValue(2), String)
        codePoorsantSuperVizor = CType(result.GetParameterValue(3), Integer?)
        ' ReturnValue is the procedure's RETURN status, not a row count.
        Return CType(result.ReturnValue, Integer)
    End Function

    <FunctionAttribute(Name:="dbo.CodeMoinHesab")>
    Public Function CodeMoinHesab(<Parameter(Name:="Name", DbType:="NVarChar(50)")> name As String,
                                  <Parameter(Name:="Code", DbType:="NVarChar(50)")> ByRef code As String) As Integer
        Dim result = ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod(), MethodInfo), name, code)
        ' Position 1 is code, the output parameter; name at position 0 is only sent in.
        code = CType(result.GetParameterValue(1), String)
        Return CType(result.ReturnValue, Integer)
    End Function
End Class

<Table(Name:="dbo.tblDaryaft")>
Public Class tblDaryaft
    ''' <summary>
    ''' The database assigns ID on insert, and SubmitChanges reads it back into the object.
    ''' </summary>
    <Column(IsPrimaryKey:=True, IsDbGenerated:=True)>
    Public Property ID As Integer
    <Column>
    Public Property fldShomareDaryaft As Long
    <Column>
    Public Property fldShomareSanad As Long
End Class

''' <summary>A cheque of a receipt, as ShowCheckDaryafti returns it from tblCheckeDaryafti.</summary>
Public Class ShowCheckDaryaftiResult
    <Column> Public Property ID As Integer
    <Column> Public Property fldShomareCheck As String
    <Column> Public Property fldsayad As String
    <Column> Public Property fldShaba As String
    <Column> Public Property fldShomareHesab As String
    <Column> Public Property fldDateSarResid As String
    <Column> Public Property fldCodeBank As String
    <Column> Public Property fldShobe As String
    <Column> Public Property fldSharheDaryaft As String
    <Column> Public Property fldMablagh As String
End Class
