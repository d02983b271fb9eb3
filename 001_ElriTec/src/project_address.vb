Imports System.Web
Imports System.Data.SqlClient

''' <summary>
''' One project_address row. Insert and Update write only the properties that are set (Guid.Empty
''' and Nothing are skipped; an empty string is written), through a DataSet on Session("cnGlobal").
''' </summary>
Public Class project_address

    Public Property project_address_id As Guid
    Public Property project_id As Guid
    Public Property project_address1 As String
    Public Property project_address2 As String
    Public Property project_city As String
    Public Property project_state As String
    Public Property project_zip As String
    Public Property project_country As String

    Private _ds_project_address As DataSet
    Private _da_project_address As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Function Insert_project_address() As Boolean
        _da_project_address = New SqlDataAdapter("SELECT * FROM project_address WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_address = New DataSet
        _da_project_address.Fill(_ds_project_address)
        _cmdBuilder = New SqlCommandBuilder(_da_project_address)
        Dim dr_new As DataRow = _ds_project_address.Tables(0).NewRow
        lp_SetColumns(dr_new)
        _ds_project_address.Tables(0).Rows.Add(dr_new)
        _da_project_address.Update(_ds_project_address)
        Return True
    End Function

    ''' <summary>False when no row has the id p_id.</summary>
    Public Function Update_project_address(ByVal p_id As Guid) As Boolean
        Dim cmdSelect As New SqlCommand("SELECT * FROM project_address WHERE project_address_id = @project_address_id;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        cmdSelect.Parameters.AddWithValue("@project_address_id", p_id)
        _da_project_address = New SqlDataAdapter(cmdSelect)
        _ds_project_address = New DataSet
        _da_project_address.Fill(_ds_project_address)
        _cmdBuilder = New SqlCommandBuilder(_da_project_address)
        If _ds_project_address.Tables(0).Rows.Count = 0 Then Return False
        lp_SetColumns(_ds_project_address.Tables(0).Rows(0))
        _da_project_address.Update(_ds_project_address)
        Return True
    End Function

    Private Sub lp_SetColumns(ByVal dr As DataRow)
        dr.BeginEdit()
        If project_address_id <> Guid.Empty Then dr("project_address_id") = project_address_id
        If project_id <> Guid.Empty Then dr("project_id") = project_id
        If project_address1 IsNot Nothing Then dr("project_address1") = project_address1
        If project_address2 IsNot Nothing Then dr("project_address2") = project_address2
        If project_city IsNot Nothing Then dr("project_city") = project_city
        If project_state IsNot Nothing Then dr("project_state") = project_state
        If project_zip IsNot Nothing Then dr("project_zip") = project_zip
        If project_country IsNot Nothing Then dr("project_country") = project_country
        dr.EndEdit()
    End Sub

End Class
