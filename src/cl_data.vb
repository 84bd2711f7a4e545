''' <summary>
''' Keeps a named list of string values and tracks which of them still need sending. addItem
''' registers a name once, in both the full list and the pending list. changeValue updates the
''' stored item, queues it as pending and raises dataChanged through hasChanged. clearValues empties
''' the queue after a send. With the ScriptIgnore attributes, JavaScriptSerializer output holds only
''' message_type and values, and values gives the full list once after isNewClientConnected is set,
''' otherwise only the pending list.
''' </summary>
Public Class cl_data

    Private m_message_type As String = "update_values"
    Private m_allvalues As New List(Of itemvalue)
    Private m_sendvalues As New List(Of itemvalue)

    Public Event dataChanged()
    Private m_hasChanged As Boolean = False
    Private m_isNewClientConnected As Boolean = False

    Function addItem(ByVal object_name As String, ByVal object_type As String, ByVal object_value As String) As Integer

        Dim returnVal As Integer = -1
        SyncLock Me
            ' A name already present returns -1. The two lists get separate itemvalue instances,
            ' and no change event is raised here.
            Dim thisitem = m_allvalues.Find(Function(x As itemvalue) x.o_n = object_name)

            If thisitem Is Nothing Then


                m_allvalues.Add(New itemvalue(object_name, object_type, object_value))
                m_sendvalues.Add(New itemvalue(object_name, object_type, object_value))
                returnVal = 1
            End If
        End SyncLock


        Return returnVal
    End Function

    Function changeValue(ByVal object_name As String, ByVal object_value As String) As Integer

        Dim returnVal As Integer = -1
        SyncLock Me
            Try
                ' For an unknown name Find yields Nothing, so the next line throws and the catch
                ' turns that into a -1 return. The same instance is queued on every change, so the
                ' pending list can hold duplicates.
                Dim thisitem = m_allvalues.Find(Function(x As itemvalue) x.o_n = object_name)
                thisitem.o_v = object_value
                m_sendvalues.Add(thisitem)
                returnVal = 1
                hasChanged = True
            Catch ex As Exception
                Debug.Print(ex.ToString)
            End Try
        End SyncLock
        Return returnVal
    End Function

    Sub clearValues()

        m_sendvalues.Clear()
        hasChanged = False

    End Sub
    <System.Web.Script.Serialization.ScriptIgnore()>
    Public Property isNewClientConnected As Boolean
        Get
            Return m_isNewClientConnected
        End Get
        Set(value As Boolean)
            m_isNewClientConnected = value
        End Set
    End Property
    Public ReadOnly Property values As List(Of itemvalue)
        Get
            ' Reading this property clears the flag, so only the first read after a new client
            ' gets the full list.
            If isNewClientConnected Then
                isNewClientConnected = False
                Return m_allvalues
            Else
                Return m_sendvalues
            End If

        End Get

    End Property

    Public Property message_type() As String
        Get
            Return m_message_type
        End Get
        Set(ByVal value As String)
            m_message_type = value
        End Set
    End Property

    <System.Web.Script.Serialization.ScriptIgnore()>
    Public Property hasChanged As Boolean
        Get
            Return m_hasChanged
        End Get
        Set(value As Boolean)
            m_hasChanged = value
            If value Then
                RaiseEvent dataChanged()
            End If

        End Set
    End Property
End Class
