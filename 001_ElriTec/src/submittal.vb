' Maps one row of the submittal table to an object and writes it back through ADO.NET. A caller
' fills the properties, then calls Insert_submittal to add a row or Update_submittal with a key to
' change one. Each of these builds a new SqlDataAdapter on the SqlConnection kept in the web
' session under "cnGlobal" and loads either the table layout or the target row. It then copies
' only the properties that hold a value into a DataRow, and a SqlCommandBuilder supplies the
' INSERT or UPDATE the adapter runs. The deletes send a DELETE statement through SQLNative
' instead, and no method reads values back into the properties.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class submittal
    ''' <summary>
    ''' Backing fields for the column properties. A Guid field starts at its default value and a
    ''' Nullable field starts with no value, and the insert and update methods treat both as "not
    ''' set" and skip them.
    ''' </summary>
    Private _submittal_id As Guid
    Private _ol_client_id As Nullable(Of Short)
    Private _event_id As Nullable(Of Short)
    Private _create_date As Nullable(Of DateTime)
    Private _csi_nr As String
    Private _color_selected As String
    Private _material_selected As String
    Private _date_returned As Nullable(Of DateTime)
    Private _date_referred As Nullable(Of DateTime)
    Private _date_returned_to_gc As Nullable(Of DateTime)
    Private _nr_copies_rcvd As Nullable(Of Short)
    Private _nr_copies_returned As Nullable(Of Short)
    Private _nr_copies_referred As Nullable(Of Short)
    Private _nr_copies_returned_to_gc As Nullable(Of Short)
    Private _planned_submittal_date As Nullable(Of DateTime)
    Private _user_id As Guid
    Private _referred_to As String
    Private _comments As String
    Private _submittal_nr As String
    Private _modify_date As Nullable(Of DateTime)
    Private _status_date As Nullable(Of DateTime)
    Private _submittal_type_id As Guid
    Private _created_by_id As Guid
    Private _modified_by_id As Guid
    Private _clc_event_date As Nullable(Of DateTime)
    Private _clc_project_name As String
    Private _status_id As Guid
    Private _clc_project_number As String
    Private _clc_contact_name As String
    Private _clc_project_name_full As String
    Private _clc_event_description As String
    Private _responsible_user_id As Guid
    Private _submitted_by As String

    ''' <summary>
    ''' These three are replaced on every Insert or Update call, so after a call they hold that
    ''' call's DataSet, adapter and command builder. The builder stays tied to the adapter so the
    ''' adapter has its generated commands when Update runs.
    ''' </summary>
    Private _ds_submittal As DataSet
    Private _da_submittal As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Property submittal_id() As Guid
        Get
            Return Me._submittal_id
        End Get
        Set(ByVal Value As Guid)
            Me._submittal_id = Value
        End Set
    End Property

    Public Property ol_client_id() As Nullable(Of Short)
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal Value As Nullable(Of Short))
            Me._ol_client_id = Value
        End Set
    End Property

    Public Property event_id() As Nullable(Of Short)
        Get
            Return Me._event_id
        End Get
        Set(ByVal Value As Nullable(Of Short))
            Me._event_id = Value
        End Set
    End Property

    Public Property create_date() As Nullable(Of DateTime)
        Get
            Return Me._create_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._create_date = Value
        End Set
    End Property

    Public Property csi_nr() As String
        Get
            Return Me._csi_nr
        End Get
        Set(ByVal Value As String)
            Me._csi_nr = Value
        End Set
    End Property

    Public Property color_selected() As String
        Get
            Return Me._color_selected
        End Get
        Set(ByVal Value As String)
            Me._color_selected = Value
        End Set
    End Property

    Public Property material_selected() As String
        Get
            Return Me._material_selected
        End Get
        Set(ByVal Value As String)
            Me._material_selected = Value
        End Set
    End Property

    Public Property date_returned() As Nullable(Of DateTime)
        Get
            Return Me._date_returned
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._date_returned = Value
        End Set
    End Property

    Public Property date_referred() As Nullable(Of DateTime)
        Get
            Return Me._date_referred
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._date_referred = Value
        End Set
    End Property

    Public Property date_returned_to_gc() As Nullable(Of DateTime)
        Get
            Return Me._date_returned_to_gc
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._date_returned_to_gc = Value
        End Set
    End Property

    Public Property nr_copies_rcvd() As Nullable(Of Short)
        Get
            Return Me._nr_copies_rcvd
        End Get
        Set(ByVal Value As Nullable(Of Short))
            Me._nr_copies_rcvd = Value
        End Set
    End Property

    Public Property nr_copies_returned() As Nullable(Of Short)
        Get
            Return Me._nr_copies_returned
        End Get
        Set(ByVal Value As Nullable(Of Short))
            Me._nr_copies_returned = Value
        End Set
    End Property

    Public Property nr_copies_referred() As Nullable(Of Short)
        Get
            Return Me._nr_copies_referred
        End Get
        Set(ByVal Value As Nullable(Of Short))
            Me._nr_copies_referred = Value
        End Set
    End Property

    Public Property nr_copies_returned_to_gc() As Nullable(Of Short)
        Get
            Return Me._nr_copies_returned_to_gc
        End Get
        Set(ByVal Value As Nullable(Of Short))
            Me._nr_copies_returned_to_gc = Value
        End Set
    End Property
    Public Property planned_submittal_date() As Nullable(Of DateTime)
        Get
            Return Me._planned_submittal_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._planned_submittal_date = Value
        End Set
    End Property
    Public Property user_id() As Guid
        Get
            Return Me._user_id
        End Get
        Set(ByVal Value As Guid)
            Me._user_id = Value
        End Set
    End Property
    Public Property referred_to() As String
        Get
            Return Me._referred_to
        End Get
        Set(ByVal Value As String)
            Me._referred_to = Value
        End Set
    End Property

    Public Property comments() As String
        Get
            Return Me._comments
        End Get
        Set(ByVal Value As String)
            Me._comments = Value
        End Set
    End Property
    Public Property submittal_nr() As String
        Get
            Return Me._submittal_nr
        End Get
        Set(ByVal Value As String)
            Me._submittal_nr = Value
        End Set
    End Property
    Public Property modify_date() As Nullable(Of DateTime)
        Get
            Return Me._modify_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._modify_date = Value
        End Set
    End Property

    Public Property status_date() As Nullable(Of DateTime)
        Get
            Return Me._status_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._status_date = Value
        End Set
    End Property
    Public Property submittal_type_id() As Guid
        Get
            Return Me._submittal_type_id
        End Get
        Set(ByVal Value As Guid)
            Me._submittal_type_id = Value
        End Set
    End Property
    Public Property created_by_id() As Guid
        Get
            Return Me._created_by_id
        End Get
        Set(ByVal Value As Guid)
            Me._created_by_id = Value
        End Set
    End Property
    Public Property modified_by_id() As Guid
        Get
            Return Me._modified_by_id
        End Get
        Set(ByVal Value As Guid)
            Me._modified_by_id = Value
        End Set
    End Property
    Public Property clc_event_date() As Nullable(Of DateTime)
        Get
            Return Me._clc_event_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            Me._clc_event_date = Value
        End Set
    End Property

    Public Property clc_project_name() As String
        Get
            Return Me._clc_project_name
        End Get
        Set(ByVal Value As String)
            Me._clc_project_name = Value
        End Set
    End Property
    Public Property status_id() As Guid
        Get
            Return Me._status_id
        End Get
        Set(ByVal Value As Guid)
            Me._status_id = Value
        End Set
    End Property
    Public Property clc_project_number() As String
        Get
            Return Me._clc_project_number
        End Get
        Set(ByVal Value As String)
            Me._clc_project_number = Value
        End Set
    End Property

    Public Property clc_contact_name() As String
        Get
            Return Me._clc_contact_name
        End Get
        Set(ByVal Value As String)
            Me._clc_contact_name = Value
        End Set
    End Property

    Public Property clc_project_name_full() As String
        Get
            Return Me._clc_project_name_full
        End Get
        Set(ByVal Value As String)
            Me._clc_project_name_full = Value
        End Set
    End Property

    Public Property clc_event_description() As String
        Get
            Return Me._clc_event_description
        End Get
        Set(ByVal Value As String)
            Me._clc_event_description = Value
        End Set
    End Property
    Public Property responsible_user_id() As Guid
        Get
            Return Me._responsible_user_id
        End Get
        Set(ByVal Value As Guid)
            Me._responsible_user_id = Value
        End Set
    End Property
    Public Property submitted_by() As String
        Get
            Return Me._submitted_by
        End Get
        Set(ByVal Value As String)
            Me._submitted_by = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds one submittal row built from the properties. Fill and Update exceptions are not caught
    ''' and reach the caller. Unset properties leave their columns DBNull, which the generated
    ''' INSERT sends as NULL. Example: with only submittal_id, status_id and comments set, the new
    ''' row carries those three values and every other column is NULL.
    ''' </summary>
    Public Function Insert_submittal() As Boolean
        ' WHERE 1=2 matches no row, so Fill loads only the column layout of submittal. That layout
        ' gives NewRow the table's columns and gives the command builder a SELECT to derive its
        ' INSERT from. Fill opens the session connection itself if it is closed and closes it
        ' again afterwards.
        _da_submittal = New SqlDataAdapter("SELECT * FROM submittal WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_submittal = New DataSet
        _da_submittal.Fill(_ds_submittal)
        ' The builder must exist before Update is called, because it hooks the adapter so the
        ' INSERT is generated from the SELECT when Update needs it.
        _cmdBuilder = New SqlCommandBuilder(_da_submittal)

        Dim dr As DataRow
        dr = _ds_submittal.Tables(0).NewRow()
        dr.BeginEdit()
        ' A Guid compared with Nothing is compared with its default value, so a Guid property
        ' never assigned is skipped. Nullable properties are skipped when they have no value, and
        ' strings when they are Nothing, but an empty string is still written.
        If Me.submittal_id <> Nothing Then dr("submittal_id") = Me.submittal_id
        If Me.ol_client_id IsNot Nothing Then dr("ol_client_id") = Me.ol_client_id.ToString
        If Me.event_id IsNot Nothing Then dr("event_id") = Me.event_id
        If Me.create_date IsNot Nothing Then dr("create_date") = Me.create_date
        If Me.csi_nr IsNot Nothing Then dr("csi_nr") = Me.csi_nr
        If Me.color_selected IsNot Nothing Then dr("color_selected") = Me.color_selected
        If Me.material_selected IsNot Nothing Then dr("material_selected") = Me.material_selected
        If Me.date_returned IsNot Nothing Then dr("date_returned") = Me.date_returned
        If Me.date_referred IsNot Nothing Then dr("date_referred") = Me.date_referred
        If Me.date_returned_to_gc IsNot Nothing Then dr("date_returned_to_gc") = Me.date_returned_to_gc
        If Me.nr_copies_rcvd IsNot Nothing Then dr("nr_copies_rcvd") = Me.nr_copies_rcvd
        If Me.nr_copies_returned IsNot Nothing Then dr("nr_copies_returned") = Me.nr_copies_returned
        If Me.nr_copies_referred IsNot Nothing Then dr("nr_copies_referred") = Me.nr_copies_referred
        If Me.nr_copies_returned_to_gc IsNot Nothing Then dr("nr_copies_returned_to_gc") = Me.nr_copies_returned_to_gc
        If Me.planned_submittal_date IsNot Nothing Then dr("planned_submittal_date") = Me.planned_submittal_date
        If Me.user_id <> Nothing Then dr("user_id") = Me.user_id
        If Me.referred_to IsNot Nothing Then dr("referred_to") = Me.referred_to
        If Me.comments IsNot Nothing Then dr("comments") = Me.comments
        If Me.submittal_nr IsNot Nothing Then dr("submittal_nr") = Me.submittal_nr
        If Me.modify_date IsNot Nothing Then dr("modify_date") = Me.modify_date
        If Me.status_date IsNot Nothing Then dr("status_date") = Me.status_date
        If Me.submittal_type_id <> Nothing Then dr("submittal_type_id") = Me.submittal_type_id
        If Me.created_by_id <> Nothing Then dr("created_by_id") = Me.created_by_id
        If Me.modified_by_id <> Nothing Then dr("modified_by_id") = Me.modified_by_id
        If Me.clc_event_date IsNot Nothing Then dr("clc_event_date") = Me.clc_event_date
        If Me.clc_project_name IsNot Nothing Then dr("clc_project_name") = Me.clc_project_name
        If Me.status_id <> Nothing Then dr("status_id") = Me.status_id
        If Me.clc_project_number IsNot Nothing Then dr("clc_project_number") = Me.clc_project_number
        If Me.clc_contact_name IsNot Nothing Then dr("clc_contact_name") = Me.clc_contact_name
        If Me.clc_project_name_full IsNot Nothing Then dr("clc_project_name_full") = Me.clc_project_name_full
        If Me.clc_event_description IsNot Nothing Then dr("clc_event_description") = Me.clc_event_description
        If Me.responsible_user_id <> Nothing Then dr("responsible_user_id") = Me.responsible_user_id
        If Me.submitted_by IsNot Nothing Then dr("submitted_by") = Me.submitted_by

        ' EndEdit commits the assigned values before the row joins the table. Rows.Add then marks
        ' the row Added, which is what makes Update send an INSERT for it.
        dr.EndEdit()

        _ds_submittal.Tables(0).Rows.Add(dr)
        ' Fill gave Tables(0) the default name "Table", and Update(DataSet) writes the table with
        ' that same default name, so this is the table that reaches the database.
        _da_submittal.Update(_ds_submittal)

        ' True is returned whenever Update finishes without an exception; the number of affected
        ' rows is not checked.
        Return True
    End Function

    ''' <summary>
    ''' Loads the submittal row whose submittal_id equals p_id, overwrites the columns whose
    ''' properties hold a value, and writes the row back. Unset properties keep the values Fill
    ''' read, so this method can change a column but cannot set it back to NULL. Example: with only
    ''' status_id and status_date set, only those two columns change.
    ''' </summary>
    Public Function Update_submittal(ByVal p_id As Guid) As Boolean
        ' The SELECT names the key so Fill holds only the matching row. The command builder
        ' derives its UPDATE from this SELECT, which needs the table's key column among the
        ' selected columns.
        _da_submittal = New SqlDataAdapter("SELECT * FROM submittal WHERE submittal_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_submittal = New DataSet
        _da_submittal.Fill(_ds_submittal)
        _cmdBuilder = New SqlCommandBuilder(_da_submittal)
        ' No matching row means nothing is written, and this is the only path that returns False.
        If _ds_submittal.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim dr As DataRow
        ' Only Rows(0) is edited; any further rows Fill returned are left unchanged.
        dr = _ds_submittal.Tables(0).Rows(0)
        dr.BeginEdit()
        ' A set submittal_id that differs from p_id would overwrite the key of the row just found,
        ' so callers leave it unset or equal to p_id.
        If Me.submittal_id <> Nothing Then dr("submittal_id") = Me.submittal_id
        If Me.ol_client_id IsNot Nothing Then dr("ol_client_id") = Me.ol_client_id
        If Me.event_id IsNot Nothing Then dr("event_id") = Me.event_id
        If Me.create_date IsNot Nothing Then dr("create_date") = Me.create_date
        If Me.csi_nr IsNot Nothing Then dr("csi_nr") = Me.csi_nr
        If Me.color_selected IsNot Nothing Then dr("color_selected") = Me.color_selected
        If Me.material_selected IsNot Nothing Then dr("material_selected") = Me.material_selected
        If Me.date_returned IsNot Nothing Then dr("date_returned") = Me.date_returned
        If Me.date_referred IsNot Nothing Then dr("date_referred") = Me.date_referred
        If Me.date_returned_to_gc IsNot Nothing Then dr("date_returned_to_gc") = Me.date_returned_to_gc
        If Me.nr_copies_rcvd IsNot Nothing Then dr("nr_copies_rcvd") = Me.nr_copies_rcvd
        If Me.nr_copies_returned IsNot Nothing Then dr("nr_copies_returned") = Me.nr_copies_returned
        If Me.nr_copies_referred IsNot Nothing Then dr("nr_copies_referred") = Me.nr_copies_referred
        If Me.nr_copies_returned_to_gc IsNot Nothing Then dr("nr_copies_returned_to_gc") = Me.nr_copies_returned_to_gc
        If Me.planned_submittal_date IsNot Nothing Then dr("planned_submittal_date") = Me.planned_submittal_date
        If Me.user_id <> Nothing Then dr("user_id") = Me.user_id
        If Me.referred_to IsNot Nothing Then dr("referred_to") = Me.referred_to
        If Me.comments IsNot Nothing Then dr("comments") = Me.comments
        If Me.submittal_nr IsNot Nothing Then dr("submittal_nr") = Me.submittal_nr
        If Me.modify_date IsNot Nothing Then dr("modify_date") = Me.modify_date
        If Me.status_date IsNot Nothing Then dr("status_date") = Me.status_date
        If Me.submittal_type_id <> Nothing Then dr("submittal_type_id") = Me.submittal_type_id
        If Me.created_by_id <> Nothing Then dr("created_by_id") = Me.created_by_id
        If Me.modified_by_id <> Nothing Then dr("modified_by_id") = Me.modified_by_id
        If Me.clc_event_date IsNot Nothing Then dr("clc_event_date") = Me.clc_event_date
        If Me.clc_project_name IsNot Nothing Then dr("clc_project_name") = Me.clc_project_name
        If Me.status_id <> Nothing Then dr("status_id") = Me.status_id
        If Me.clc_project_number IsNot Nothing Then dr("clc_project_number") = Me.clc_project_number
        If Me.clc_contact_name IsNot Nothing Then dr("clc_contact_name") = Me.clc_contact_name
        If Me.clc_project_name_full IsNot Nothing Then dr("clc_project_name_full") = Me.clc_project_name_full
        If Me.clc_event_description IsNot Nothing Then dr("clc_event_description") = Me.clc_event_description
        If Me.responsible_user_id <> Nothing Then dr("responsible_user_id") = Me.responsible_user_id
        If Me.submitted_by IsNot Nothing Then dr("submitted_by") = Me.submitted_by
        ' Once a value has been assigned, the row is Modified after EndEdit and Update sends an
        ' UPDATE. If no property held a value, the row stays Unchanged, nothing is sent, and the
        ' method still returns True.
        dr.EndEdit()

        _da_submittal.Update(_ds_submittal)

        Return True
    End Function

    ''' <summary>
    ''' Deletes the submittal row with the given key by passing a DELETE statement to
    ''' SQLNative.ExecuteSql, and returns True when that call returns a nonzero value. Rows in
    ''' submittal_contact and submittal_status_history are not touched here. Those classes have
    ''' their own deletes that match on submittal_id.
    ''' </summary>
    Public Function Delete_submittal(ByVal p_id As Guid) As Boolean
        Dim strsql As String = "DELETE FROM submittal WHERE submittal_id = '" & p_id.ToString & "';"
        Dim SqlNat As New SQLNative
        Return SqlNat.ExecuteSql(strsql, False) <> 0
    End Function

    ''' <summary>
    ''' This overload matches on the note_id and project_id columns instead of the key, so one call
    ''' can remove several rows. The result is again whether ExecuteSql returned a nonzero value.
    ''' </summary>
    Public Function Delete_submittal(ByVal note_id As Guid, ByVal project_id As Guid) As Boolean
        Dim strsql As String = "DELETE FROM submittal WHERE note_id = '" & note_id.ToString & "' AND project_id='" & project_id.ToString & "';"
        Dim SqlNat As New SQLNative
        Return SqlNat.ExecuteSql(strsql, False) <> 0
    End Function

End Class
