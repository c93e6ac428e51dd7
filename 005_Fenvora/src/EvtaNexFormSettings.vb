''' <summary>
''' Saves each user's form layouts as one XML document in a database blob, and applies them back to
''' forms. init reads the user's stored version and loads the blob into the in-memory document only
''' when that version equals m_formsettingsver; otherwise it starts from an empty formsettings root.
''' save_formposition walks a form and its nested containers and writes position, size, state and
''' grid column layout under that form's element. save writes the document back through save_blob
''' only after such a write has happened. load_formsettings reads the same XPaths and applies them
''' to the controls. init must complete first, because load_formsettings, save_formposition and save
''' return without acting until init_done is set.
''' </summary>
Public Class EvtaNexFormSettings

    ''' <summary>
    ''' Stored in fld_ams_name; together with the user id it selects the single row that holds this
    ''' document.
    ''' </summary>
    Private Const m_BlobKey As String = "EvtaNexAMS3_Manager"
    ''' <summary>
    ''' Set only at the end of an init that threw nothing; every exception in init is swallowed, so
    ''' a failed init leaves the public load and save methods inert.
    ''' </summary>
    Private init_done As Boolean
    ''' <summary>
    ''' Set by write_elementdata and write_columndata; save goes to the database only when this is
    ''' True.
    ''' </summary>
    Private m_haschanged As Boolean = False
    ''' <summary>
    ''' May be Nothing; init then starts from an empty document and save_blob returns without
    ''' writing.
    ''' </summary>
    Private m_SqlConnection As SqlClient.SqlConnection
    Private m_UserId As Integer
    ''' <summary>
    ''' Root element formsettings with one form child per form name; every lookup and write goes
    ''' through this document.
    ''' </summary>
    Private m_xmlDoc As System.Xml.XmlDocument
    ''' <summary>
    ''' Written to fld_ams_ver on each save_blob. init ignores any stored row whose version text
    ''' differs and starts empty, and the next save overwrites that row with this version.
    ''' </summary>
    Private Const m_formsettingsver As String = "1.0"


    ''' <summary>
    ''' Only stores the arguments. init later calls ExecuteScalar directly, which needs an open
    ''' connection; if it is closed, init's Catch swallows the error and init_done stays False.
    ''' </summary>
    Public Sub New(ByVal SQlCon As SqlClient.SqlConnection, ByVal UserId As Integer)
        m_SqlConnection = SQlCon
        m_UserId = UserId
    End Sub


    ''' <summary>
    ''' Returns the first node the XPath selects. When nothing matches and create_noexists is True,
    ''' it returns a new detached element named nodename and sets isnew, and the caller must append
    ''' it under the right parent. isnew is only ever set to True here, never back to False. Any
    ''' exception, including a bad XPath, yields Nothing.
    ''' </summary>
    Private Function find_xmlnode(ByVal xpath As String, ByVal create_noexists As Boolean, ByVal nodename As String, ByRef isnew As Boolean) As System.Xml.XmlElement
        Try
            Dim nodes As System.Xml.XmlNodeList
            With m_xmlDoc
                ' The XPaths are built from form and control names inside single quotes. A name
                ' containing an apostrophe ends the literal early, SelectNodes throws, and the
                ' Catch returns Nothing.
                nodes = .SelectNodes(xpath)
            End With
            If nodes.Count = 0 Then
                If Not create_noexists Then Return Nothing
                isnew = True
                find_xmlnode = m_xmlDoc.CreateElement(nodename)
            Else
                find_xmlnode = nodes(0)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no row matches; an error is thrown, so init does not take it for no
    ''' settings. The caller owns the returned stream and must close it.
    ''' </summary>
    Function load_blob(ByVal BlobKey As String, ByVal UsrId As Integer, Optional ByVal XmlFilePath As String = "") As IO.MemoryStream
        Try
            ' Top 1 with both key and user id in the filter, so at most one row is read even if
            ' several match.
            Dim sql As String = "Select Top 1 * from tbl_ams_formsettings where fld_ams_name = @name AND fld_ams_usrid = @usrid"
            Dim oConadapter As New SqlClient.SqlDataAdapter(sql, m_SqlConnection)
            oConadapter.SelectCommand.Parameters.AddWithValue("@name", If(BlobKey, ""))
            oConadapter.SelectCommand.Parameters.AddWithValue("@usrid", UsrId)
            Dim oSqlCB As New SqlClient.SqlCommandBuilder(oConadapter)
            Dim ds As New DataSet
            Dim memStream As New IO.MemoryStream
            oConadapter.Fill(ds, "tbl_ams_formsettings")

            If ds.Tables("tbl_ams_formsettings").Rows.Count > 0 Then
                Dim drow As DataRow
                drow = ds.Tables("tbl_ams_formsettings").Rows(0)
                Dim blobArr() As Byte
                ' The column value is assigned directly to a Byte array; a DBNull here fails the
                ' conversion and the rethrow below passes that to the caller.
                blobArr = drow.Item("fld_blob")
                Dim blobUBound As Long = UBound(blobArr)
                memStream.Write(blobArr, 0, blobUBound)
                ' Rewinds the stream so XmlDocument.Load in init parses from the start.
                memStream.Position = 0
                load_blob = memStream
            Else
                load_blob = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Looks up a saved element without creating one. If found, it always applies the location and
    ''' applies the size only when the stored state is Normal. ctrl is late bound, so Location and
    ''' Size resolve at run time. If position_y is missing, load_elementdata stops at that
    ''' attribute, leaving position (x, 0), state Normal and size (0, 0), and the control is then
    ''' sized to 0 by 0.
    ''' </summary>
    Private Sub get_controldata(ByVal xpath As String, ByRef ctrl As Object)
        ' New Boolean is a throwaway for the ByRef isnew, since nothing is created when
        ' create_noexists is False.
        Dim xmlelementdata As System.Xml.XmlElement = find_xmlnode(xpath, False, "", New Boolean)
        If Not xmlelementdata Is Nothing Then
            Dim position As Point
            Dim size As Size
            Dim state As FormWindowState
            load_elementdata(xmlelementdata, position, size, state)
            ctrl.Location = position
            If state = FormWindowState.Normal Then
                ctrl.Size = size
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the saved width, header visible position and hidden flag to a late-bound grid
    ''' column. hidden starts as True. If column_width fails to parse, load_columndata stops there,
    ''' and the column receives width 0, position 0 and Hidden True.
    ''' </summary>
    Private Sub get_gridcoldata(ByVal xpath As String, ByRef gridcol As Object)
        Dim hidden As Boolean = True
        Dim xmlelementdata As System.Xml.XmlElement = find_xmlnode(xpath, False, "", New Boolean)
        If Not xmlelementdata Is Nothing Then
            Dim vis_position As Integer
            Dim width As Integer
            load_columndata(xmlelementdata, width, vis_position, hidden)
            gridcol.Width = width
            gridcol.Header.VisiblePosition = vis_position
            gridcol.Hidden = hidden
        End If
    End Sub

    ''' <summary>
    ''' Builds m_xmlDoc either from the stored blob or as an empty formsettings root, and sets
    ''' init_done only if no exception occurs.
    ''' </summary>
    Sub init()
        Dim MemoryStream As New IO.MemoryStream
        Try
            Dim usr_id As Integer = m_UserId

            If Not m_SqlConnection Is Nothing Then
                Dim sqlcmd As SqlClient.SqlCommand
                Dim sqlresult As Object
                sqlcmd = m_SqlConnection.CreateCommand
                ' Filters on user id only, not on m_BlobKey, so any row of this user supplies the
                ' version. ExecuteScalar returns the first column of the first row.
                sqlcmd.CommandText = "Select fld_ams_ver from tbl_ams_formsettings where fld_ams_usrid=@usrid"
                sqlcmd.Parameters.AddWithValue("@usrid", usr_id)
                sqlresult = sqlcmd.ExecuteScalar
                ' With no row, ExecuteScalar gives Nothing rather than DBNull, and CStr(Nothing)
                ' is "", which does not match. A DBNull version becomes 0, and "0" does not match
                ' either. Both cases lead to the empty document.
                sqlresult = IIf(TypeOf sqlresult Is DBNull, 0, sqlresult)
                If CStr(sqlresult) = m_formsettingsver Then
                    ' Takes the stream returned by load_blob in place of the one created above.
                    ' Load then parses it and it is closed here, since the caller owns it.
                    MemoryStream = load_blob(m_BlobKey, usr_id, "")
                    m_xmlDoc = New System.Xml.XmlDocument
                    If Not MemoryStream Is Nothing Then
                        m_xmlDoc.Load(MemoryStream)
                        MemoryStream.Close()
                    Else
                        ' The version matched but no row exists under this key and user, so the
                        ' document starts empty.
                        m_xmlDoc.LoadXml("<formsettings></formsettings>")
                    End If
                Else
                    m_xmlDoc = New System.Xml.XmlDocument
                    m_xmlDoc.LoadXml("<formsettings></formsettings>")
                End If
            Else
                m_xmlDoc = New System.Xml.XmlDocument
                m_xmlDoc.LoadXml("<formsettings></formsettings>")
            End If
            ' Skipped when anything above threw. m_xmlDoc may then be Nothing, and the gated
            ' methods exit early.
            init_done = True
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Parses the attributes in the order width, position, hidden. CInt and CBool throw on empty or
    ''' non-numeric text, and the Catch ends parsing there, so the later ByRef outputs keep the
    ''' caller's values. column_hidden is stored as "True" or "False", which CBool reads back.
    ''' </summary>
    Private Sub load_columndata(ByVal xmlelementdata As System.Xml.XmlElement, ByRef width As Integer, ByRef col_position As Integer, ByRef col_hidden As Boolean)
        Try
            Dim text As String = ""
            text = xmlelementdata.GetAttribute("column_width")
            width = CInt(text)
            text = xmlelementdata.GetAttribute("column_position")
            col_position = CInt(text)
            text = xmlelementdata.GetAttribute("column_hidden")
            col_hidden = CBool(text)
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Recursive walk over Container.Controls, matched on the full runtime type name, so a subclass
    ''' of a listed control matches no case and is neither restored nor entered. The Static recCount
    ''' persists across calls on this instance. It is reset by Reset_RecCount and by any container
    ''' with no children, and when it reaches 20 that call clears it and returns without visiting
    ''' its controls.
    ''' </summary>
    Private Sub load_controlsettings(ByVal Container As Object, ByVal formname As String, Optional ByVal Reset_RecCount As Boolean = False)
        Static recCount As Integer
        Try
            If Reset_RecCount Then recCount = 0
            If recCount = 20 Then
                recCount = 0
                Exit Sub
            End If
            If Container.Controls.Count = 0 Then
                recCount = 0
            End If
            Dim saveXpath As String

            For Each ctrl As Object In Container.Controls
                Select Case ctrl.GetType.ToString
                    ' Each container case restores its own bounds, increments recCount and then
                    ' recurses into it. Grids, labels and tree views are restored but not entered.
                    Case "System.Windows.Forms.Panel"
                        saveXpath = "/formsettings/form[@name='" & formname & "']/Panel[@name='" & ctrl.Name & "']"
                        get_controldata(saveXpath, ctrl)
                        recCount = recCount + 1
                        load_controlsettings(ctrl, formname)
                    Case "Infragistics.Win.UltraWinTabControl.UltraTabControl"
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraTabCtrl[@name='" & ctrl.Name & "']"
                        get_controldata(saveXpath, ctrl)
                        recCount = recCount + 1
                        load_controlsettings(ctrl, formname)
                    Case "Infragistics.Win.UltraWinTabControl.UltraTabPageControl"
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraTabPageCtrl[@name='" & ctrl.Name & "']"
                        get_controldata(saveXpath, ctrl)
                        recCount = recCount + 1
                        load_controlsettings(ctrl, formname)
                    Case "Infragistics.Win.Misc.UltraLabel"
                        ' save_controlsettings writes no InfraLabel element, so this lookup finds
                        ' one only if the stored document already contains it.
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraLabel[@name='" & ctrl.Name & "']"
                        get_controldata(saveXpath, ctrl)
                    ' Restores the grid's bounds and then each column, keyed by column key and
                    ' band index, matching the GridColumn elements that save_controlsettings nests
                    ' under the grid element.
                    Case "Infragistics.Win.UltraWinGrid.UltraGrid"
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraGrid[@name='" & ctrl.Name & "']"
                        get_controldata(saveXpath, ctrl)
                        With ctrl
                            For Each grdband In .DisplayLayout.Bands
                                For Each grdcol In grdband.Columns
                                    saveXpath = "/formsettings/form[@name='" & formname & "']/InfraGrid[@name='" & ctrl.Name & "']" & "/GridColumn[@column_key='" & grdcol.Key & "'][@Band_Index='" & grdband.Index & "']"
                                    get_gridcoldata(saveXpath, grdcol)
                                Next
                            Next
                        End With
                    Case "Infragistics.Win.UltraWinDock.WindowDockingArea"
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraDock[@name='" & ctrl.Name & "']"
                        get_controldata(saveXpath, ctrl)
                        recCount = recCount + 1
                        load_controlsettings(ctrl, formname)
                    Case "Infragistics.Win.UltraWinDock.DockableWindow"
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraDockWindow[@name='" & ctrl.Name & "']"
                        get_controldata(saveXpath, ctrl)
                        recCount = recCount + 1
                        load_controlsettings(ctrl, formname)
                    Case "System.Windows.Forms.TreeView"
                        ' A fill-docked TreeView takes its bounds from docking: it is skipped, and
                        ' the controls after it are restored.
                        If ctrl.Dock = DockStyle.Fill Then Continue For
                        saveXpath = "/formsettings/form[@name='" & formname & "']/Treeview[@name='" & ctrl.Name & "']"
                        get_controldata(saveXpath, ctrl)
                End Select
            Next
        Catch ex As Exception
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Reads position, then state, then size only when the state is Normal, which mirrors
    ''' write_elementdata, where sizes are written only in the Normal state. If state is missing or
    ''' not numeric, the caller's value (Normal, 0) stays. Parse errors stop reading at the failing
    ''' attribute.
    ''' </summary>
    Private Sub load_elementdata(ByVal xmlelementdata As System.Xml.XmlElement, ByRef pos As Point, ByRef size As Size, ByRef state As FormWindowState)
        Dim text As String = ""

        Try
            text = xmlelementdata.GetAttribute("position_x")
            pos.X = CInt(text)
            text = xmlelementdata.GetAttribute("position_y")
            pos.Y = CInt(text)
            text = xmlelementdata.GetAttribute("state")
            ' CInt gives the number that write_elementdata stored as text, and it converts
            ' implicitly to FormWindowState.
            If text.Length > 0 AndAlso IsNumeric(text) Then state = CInt(text)
            If state = FormWindowState.Normal Then
                text = xmlelementdata.GetAttribute("size_width")
                size.Width = CInt(text)
                text = xmlelementdata.GetAttribute("size_height")
                size.Height = CInt(text)
            End If
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Restores a form from its form element. Nothing happens when the form has never been saved or
    ''' when init has not completed.
    ''' </summary>
    Sub load_formsettings(ByVal frm As Form)
        If init_done = False Then Exit Sub
        Dim position As Point
        Dim size As Size
        Dim state As FormWindowState
        Dim xmlelementdata As System.Xml.XmlElement
        Try
            xmlelementdata = find_xmlnode("/formsettings/form[@name='" & frm.Name & "']", False, "", False)
            If Not xmlelementdata Is Nothing Then
                load_elementdata(xmlelementdata, position, size, state)
                frm.Location = position
                ' Location is set before WindowState, and Size is applied only for Normal, so a
                ' maximized or minimized form is not resized here.
                frm.WindowState = state
                If state = FormWindowState.Normal Then frm.Size = size
                ' Reset_RecCount starts the container count fresh for this form.
                load_controlsettings(frm, frm.Name, True)
            End If
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Serializes the whole document to memory and writes it as one blob. It skips the database
    ''' when nothing has been written since construction. Errors are swallowed.
    ''' </summary>
    Sub save()
        Dim MemoryStream As New IO.MemoryStream
        Try
            If init_done = False Then Exit Sub
            If m_haschanged Then
                m_xmlDoc.Save(MemoryStream)
                ' save_blob reads from the current position, so the stream is rewound after Save
                ' leaves it at the end.
                MemoryStream.Position = 0
                save_blob(MemoryStream, m_BlobKey, m_UserId)
                MemoryStream.Close()
            End If
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Upsert of one row per key and user: it selects the row, inserts a new row or replaces its
    ''' blob and version, and then Update issues the INSERT or UPDATE generated by the
    ''' SqlCommandBuilder. All errors are swallowed, and the caller gets no sign of failure.
    ''' </summary>
    Sub save_blob(ByVal XML_Stream As IO.Stream, ByVal BlobKey As String, ByVal UsrId As Integer)
        Dim ds As New DataSet
        Try
            If m_SqlConnection Is Nothing Then Exit Sub

            Dim drow As DataRow
            Dim byt As Byte()
            Dim sql As String = "Select Top 1 * from tbl_ams_formsettings where fld_ams_name = @name AND fld_ams_usrid = @usrid"
            Dim oConadapter As New SqlClient.SqlDataAdapter(sql, m_SqlConnection)
            oConadapter.SelectCommand.Parameters.AddWithValue("@name", If(BlobKey, ""))
            oConadapter.SelectCommand.Parameters.AddWithValue("@usrid", UsrId)
            Dim oSqlCB As New SqlClient.SqlCommandBuilder(oConadapter)
            ' AddWithKey loads the key schema, so the builder can identify the row it updates.
            oConadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            ReDim byt(XML_Stream.Length)
            ' Reads the stream into memory before Fill and closes it here, which means save_blob
            ' takes ownership of the caller's stream.
            XML_Stream.Read(byt, 0, XML_Stream.Length)
            XML_Stream.Close()
            oConadapter.Fill(ds, "tbl_ams_formsettings")
            If ds.Tables("tbl_ams_formsettings").Rows.Count = 0 Then
                drow = ds.Tables("tbl_ams_formsettings").NewRow
                ' A new row gets the key and user id that the next select filters on.
                drow.Item("fld_ams_name") = BlobKey
                drow.Item("fld_ams_usrid") = UsrId
                drow.Item("fld_blob") = byt
                drow.Item("fld_ams_ver") = m_formsettingsver
                ds.Tables("tbl_ams_formsettings").Rows.Add(drow)
            Else
                drow = ds.Tables("tbl_ams_formsettings").Rows(0)
                drow.Item("fld_blob") = byt
                drow.Item("fld_ams_ver") = m_formsettingsver
            End If
            oConadapter.Update(ds, "tbl_ams_formsettings")

        Catch ex As Exception

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Mirrors load_controlsettings with the same element names and XPaths, so what is saved here
    ''' is found there. Every container element is appended to parent, the form element passed
    ''' unchanged down the recursion, so containers sit flat under the form, as the XPaths expect.
    ''' Only grid columns are nested, under their grid element. The same recCount rules as in
    ''' loading apply.
    ''' </summary>
    Private Sub save_controlsettings(ByVal Container As Object, ByVal formname As String, ByRef parent As System.Xml.XmlElement, Optional ByVal Reset_RecCount As Boolean = False)
        Static recCount As Integer
        Try
            Dim isnew As Boolean
            Dim xmlelem As System.Xml.XmlElement
            Dim saveXpath As String
            If Reset_RecCount Then recCount = 0

            If recCount = 20 Then
                recCount = 0
                Exit Sub
            End If
            If Container.Controls.Count = 0 Then
                recCount = 0
            End If
            For Each ctrl As Windows.Forms.Control In Container.Controls
                Select Case ctrl.GetType.ToString
                    Case "System.Windows.Forms.Panel"
                        Dim panelpos As Point = ctrl.Location
                        Dim panelsize As Size = ctrl.Size
                        saveXpath = "/formsettings/form[@name='" & formname & "']/Panel[@name='" & ctrl.Name & "']"
                        xmlelem = find_xmlnode(saveXpath, True, "Panel", isnew)
                        ' Child controls are always written with the Normal state, so their size
                        ' attributes are written every time.
                        write_elementdata(xmlelem, isnew, ctrl.Name, panelpos, panelsize, FormWindowState.Normal)
                        If isnew Then parent.AppendChild(xmlelem)
                        recCount = recCount + 1
                        save_controlsettings(ctrl, formname, parent)
                    Case "Infragistics.Win.UltraWinTabControl.UltraTabControl"
                        Dim panelpos As Point = ctrl.Location
                        Dim panelsize As Size = ctrl.Size
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraTabCtrl[@name='" & ctrl.Name & "']"
                        xmlelem = find_xmlnode(saveXpath, True, "InfraTabCtrl", isnew)
                        write_elementdata(xmlelem, isnew, ctrl.Name, panelpos, panelsize, FormWindowState.Normal)
                        If isnew Then parent.AppendChild(xmlelem)
                        recCount = recCount + 1
                        save_controlsettings(ctrl, formname, parent)
                    Case "Infragistics.Win.UltraWinTabControl.UltraTabPageControl"
                        Dim panelpos As Point = ctrl.Location
                        Dim panelsize As Size = ctrl.Size
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraTabPageCtrl[@name='" & ctrl.Name & "']"
                        xmlelem = find_xmlnode(saveXpath, True, "InfraTabPageCtrl", isnew)
                        write_elementdata(xmlelem, isnew, ctrl.Name, panelpos, panelsize, FormWindowState.Normal)
                        If isnew Then parent.AppendChild(xmlelem)
                        recCount = recCount + 1
                        save_controlsettings(ctrl, formname, parent)
                    Case "Infragistics.Win.UltraWinDock.WindowDockingArea"
                        Dim panelpos As Point = ctrl.Location
                        Dim panelsize As Size = ctrl.Size
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraDock[@name='" & ctrl.Name & "']"
                        xmlelem = find_xmlnode(saveXpath, True, "InfraDock", isnew)
                        write_elementdata(xmlelem, isnew, ctrl.Name, panelpos, panelsize, FormWindowState.Normal)
                        If isnew Then parent.AppendChild(xmlelem)
                        recCount = recCount + 1
                        save_controlsettings(ctrl, formname, parent)
                    Case "Infragistics.Win.UltraWinDock.DockableWindow"
                        Dim panelpos As Point = ctrl.Location
                        Dim panelsize As Size = ctrl.Size
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraDockWindow[@name='" & ctrl.Name & "']"
                        xmlelem = find_xmlnode(saveXpath, True, "InfraDockWindow", isnew)
                        write_elementdata(xmlelem, isnew, ctrl.Name, panelpos, panelsize, FormWindowState.Normal)
                        If isnew Then parent.AppendChild(xmlelem)
                        recCount = recCount + 1
                        save_controlsettings(ctrl, formname, parent)
                    Case "Infragistics.Win.UltraWinGrid.UltraGrid"
                        Dim panelpos As Point = ctrl.Location
                        Dim panelsize As Size = ctrl.Size
                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraGrid[@name='" & ctrl.Name & "']"
                        xmlelem = find_xmlnode(saveXpath, True, "InfraGrid", isnew)
                        write_elementdata(xmlelem, isnew, ctrl.Name, panelpos, panelsize, FormWindowState.Normal)
                        If isnew Then parent.AppendChild(xmlelem)
                        ' Holds the grid element, because xmlelem is reused for each column below.
                        Dim parentelem As System.Xml.XmlElement = xmlelem
                        With CType(ctrl, Object)
                            For Each grdband In .DisplayLayout.Bands
                                For Each grdcol In grdband.Columns
                                    Dim skip As Boolean = False
                                    ' Only String tags are compared. A column tagged
                                    ' "NoFormSetting" gets no element, and on load its XPath finds
                                    ' nothing, so it keeps its designed layout.
                                    If TypeOf grdcol.Tag Is String Then
                                        If grdcol.Tag = "NoFormSetting" Then skip = True
                                    End If
                                    If Not skip Then
                                        saveXpath = "/formsettings/form[@name='" & formname & "']/InfraGrid[@name='" & ctrl.Name & "']" & "/GridColumn[@column_key='" & grdcol.Key & "'][@Band_Index='" & grdband.Index & "']"
                                        xmlelem = find_xmlnode(saveXpath, True, "GridColumn", isnew)
                                        write_columndata(xmlelem, isnew, ctrl.Name, grdband.Index, grdcol.Key, grdcol.Width, grdcol.Header.VisiblePosition, grdcol.Hidden)
                                        If isnew Then parentelem.AppendChild(xmlelem)
                                    End If
                                Next
                            Next
                        End With

                    Case "System.Windows.Forms.TreeView"
                        Dim panelpos As Point = ctrl.Location
                        Dim panelsize As Size = ctrl.Size
                        saveXpath = "/formsettings/form[@name='" & formname & "']/Treeview[@name='" & ctrl.Name & "']"
                        xmlelem = find_xmlnode(saveXpath, True, "Treeview", isnew)
                        write_elementdata(xmlelem, isnew, ctrl.Name, panelpos, panelsize, FormWindowState.Normal)
                        If isnew Then parent.AppendChild(xmlelem)
                End Select
            Next
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Writes the form element and then its controls into the document. Nothing is stored until
    ''' save is called. The form's bounds are read before the init_done check.
    ''' </summary>
    Sub save_formposition(ByVal frm As Form)
        Dim isnew As Boolean
        Try
            Dim formpos As Point = frm.Location
            Dim formsize As Size = frm.Size
            If Not Me.init_done Then Exit Sub
            Dim xmlelem As System.Xml.XmlElement = find_xmlnode("/formsettings/form[@name='" & frm.Name & "']", True, "form", isnew)
            ' Passes True for isnew, so the name attribute is rewritten even on an existing
            ' element. When the form is not Normal, its size attributes keep the last Normal size.
            write_elementdata(xmlelem, True, frm.Name, formpos, formsize, frm.WindowState)
            ' New form elements go under the formsettings root, where the /formsettings/form
            ' XPaths look for them.
            If isnew Then m_xmlDoc.DocumentElement.AppendChild(xmlelem)
            save_controlsettings(frm, frm.Name, xmlelem, True)
        Catch ex As Exception

        Finally

        End Try

    End Sub


    ''' <summary>
    ''' SetAttribute takes strings, so the numbers and the Boolean are converted implicitly; True
    ''' becomes "True", which CBool parses on load. Band_Index and column_key are written because
    ''' the lookup XPath matches on them, and a new element without them would not be found again.
    ''' Any call sets m_haschanged, even when the values are unchanged.
    ''' </summary>
    Private Sub write_columndata(ByVal xmlelementdata As System.Xml.XmlElement, _
                           ByVal isnew As Boolean, _
                           ByVal name As String, _
                           ByVal Band_Index As Integer, _
                           ByVal ColKey As String, _
                           ByVal width As Integer, _
                           ByVal col_position As Integer, _
                           ByVal col_hidden As Boolean)
        Try
            If isnew Then xmlelementdata.SetAttribute("name", name)
            xmlelementdata.SetAttribute("Band_Index", Band_Index)
            xmlelementdata.SetAttribute("column_key", ColKey)
            xmlelementdata.SetAttribute("column_width", width)
            xmlelementdata.SetAttribute("column_position", col_position)
            xmlelementdata.SetAttribute("column_hidden", col_hidden)
            m_haschanged = True
        Catch ex As Exception

        Finally

        End Try
    End Sub

    Private Sub write_elementdata(ByVal xmlelementdata As System.Xml.XmlElement, _
                                  ByVal isnew As Boolean, _
                                  ByVal name As String, _
                                  ByVal pos As Point, _
                                  ByVal size As Size, _
                                  ByVal windowstate As FormWindowState)
        Try
            If isnew Then xmlelementdata.SetAttribute("name", name)
            xmlelementdata.SetAttribute("position_x", pos.X)
            xmlelementdata.SetAttribute("position_y", pos.Y)
            xmlelementdata.SetAttribute("state", CInt(windowstate))
            If windowstate = FormWindowState.Normal Then
                xmlelementdata.SetAttribute("size_width", size.Width)
                xmlelementdata.SetAttribute("size_height", size.Height)
            End If
            m_haschanged = True
        Catch ex As Exception

        Finally

        End Try
    End Sub

End Class
