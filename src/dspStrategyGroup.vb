' Holds one row of the SystemGroup table together with a pcStrategyGroupProperties object, and
' moves them between memory and a SQL Server Compact database. Load creates an instance for a
' given ID, opens a connection from dspBase.ConnectString and fills the fields through
' Deserialize. Save opens its own connection and calls Serialize, which updates the row by ID and
' falls back to CreateNewRecord when no row was updated. AddParameters supplies the same named
' values to both the UPDATE and the INSERT, so the two statements must keep the same placeholder
' names. The properties object is saved after the row so it carries the row's final ID.
Imports System.Data.SqlServerCe
Imports pmStruct.pmData
Imports System.Text

Public Class dspStrategyGroup

#Region "Properties"

    ''' <summary>
    ''' A value of -1 marks a group that has not been written yet. Only Load and CreateNewRecord
    ''' change it.
    ''' </summary>
    Private m_ID As Integer = -1
    Private m_Name As String = String.Empty
    Private m_Modified As DateTime = Now
    ''' <summary>
    ''' AssetClass and VolumeType start with these defaults for a new group. Deserialize overwrites
    ''' them when the row exists.
    ''' </summary>
    Private m_AssetClass As Integer = 3
    Private m_Compression As New dspCompression
    Private m_CompressionName As String
    Private m_Minutes As Integer
    ''' <summary>
    ''' BarsRequired and the two session times below are neither read by Deserialize nor written by
    ''' AddParameters, so their values last only as long as this instance.
    ''' </summary>
    Private m_BarsRequired As Integer = 0
    Private m_VolumeType As Integer = 1
    Private m_MoneyManagementComponentID As Integer = 0
    Private m_RankingComponentID As Integer = 0
    Private m_RankingCompression As Integer = 0
    Private m_RankingMinuteBars As Integer = 0
    Private m_RankingCalcCompression As Integer = 0
    Private m_RankingCalcMinuteBars As Integer = 0
    Private m_RankingFilterMethod As Integer = 0
    Private m_RankingFilterLimit As Double = 0
    Private m_RankingBarsRequired As Integer = 0
    Private m_SessionStartTime As Integer
    Private m_SessionEndTime As Integer
    ''' <summary>
    ''' Deserialize replaces this with an object built from the group's ID and AssetClass, so a
    ''' loaded group's properties follow its stored asset class.
    ''' </summary>
    Private m_Properties As New pcStrategyGroupProperties

#End Region

#Region " Object Lifetime"

    Public Sub New()
        'satisfies new() defined in class
    End Sub

    ''' <summary>
    ''' Returns an instance even when no row has this ID. In that case Deserialize keeps the field
    ''' defaults but still creates properties for that ID.
    ''' </summary>
    Public Shared Function Load(ByVal theID As Integer) As dspStrategyGroup

        Dim sg As New dspStrategyGroup
        sg.m_ID = theID

        'Open connection and deserialize self
        Using theConnection As New SqlCeConnection
            theConnection.ConnectionString = dspBase.ConnectString
            theConnection.Open()
            ' The connection closes when the Using block ends, so Deserialize must finish all its
            ' reading inside it.
            sg.Deserialize(theConnection)
        End Using

        Return sg
    End Function

    Public Sub Save()
        'This will create a new entry if none exists (m_ID=-1) or update the existing one otherwise.
        Using theConnection As New SqlCeConnection
            theConnection.ConnectionString = dspBase.ConnectString
            theConnection.Open()
            ' The same open connection serves the update, the possible insert and the identity
            ' query.
            Serialize(theConnection)
        End Using
    End Sub

    ''' <summary>
    ''' Reads only the first row that matches ID. ID is an Integer, so concatenating it into the SQL
    ''' yields a plain number. Values go through the public setters, so a null or empty stored name
    ''' leaves the current Name in place.
    ''' </summary>
    Private Sub Deserialize(ByVal theConnection As SqlCeConnection)
        Dim sSQL As String = "SELECT * FROM SystemGroup Where SystemGroup.id=" & ID.ToString
        Using theComm As New SqlCeCommand(sSQL, theConnection)
            Using iReader As SqlCeDataReader = theComm.ExecuteReader()
                If iReader.Read Then
                    Modified = dspBase.GetDBDate(iReader, "Modified", DateTime.MinValue)
                    Name = dspBase.GetDBString(iReader, "Name")
                    ' Combines the Compression and Minutes columns into one dspCompression.
                    ' AddParameters splits it back into Type and Value, so the two conversions
                    ' must stay symmetric.
                    Compression = New dspCompression(dspCompression.ConvertType(dspBase.GetDBInteger(iReader, "Compression")), dspBase.GetDBInteger(iReader, "Minutes"))
                    VolumeType = dspBase.GetDBInteger(iReader, "VolumeType")
                    RankingComponentID = dspBase.GetDBInteger(iReader, "RankingComponentID")
                    RankingCompression = dspBase.GetDBInteger(iReader, "RankingCompression")
                    RankingMinuteBars = dspBase.GetDBInteger(iReader, "RankingMinuteBars")
                    RankingCalcCompression = dspBase.GetDBInteger(iReader, "RankingCalcCompression")
                    RankingCalcMinuteBars = dspBase.GetDBInteger(iReader, "RankingCalcMinuteBars")
                    RankingFilterMethod = dspBase.GetDBInteger(iReader, "RankingFilterMethod")
                    RankingFilterLimit = dspBase.GetDBDouble(iReader, "RankingFilterLimit")
                    RankingBarsRequired = dspBase.GetDBInteger(iReader, "RankingBarsRequired")
                    AssetClass = dspBase.GetDBInteger(iReader, "AssetClass")
                    ' The MMType column maps to MoneyManagementComponentID here and in
                    ' AddParameters.
                    MoneyManagementComponentID = dspBase.GetDBInteger(iReader, "MMType")
                End If
            End Using
        End Using

        ' Built after AssetClass is read, so the properties get the stored value rather than the
        ' default 3. This also runs when no row was found.
        m_Properties = New pcStrategyGroupProperties(ID, AssetClass)
    End Sub

    Private Sub AddParameters(ByVal ceCommand As SqlCeCommand)
        With ceCommand.Parameters
            .AddWithValue("@Modified", Modified)
            .AddWithValue("@Name", Name)
            .AddWithValue("@Compression", CInt(Compression.Type))
            .AddWithValue("@Minutes", Compression.Value)
            .AddWithValue("@VolumeType", VolumeType)
            .AddWithValue("@RankingComponentID", RankingComponentID)
            .AddWithValue("@RankingCompression", RankingCompression)
            .AddWithValue("@RankingMinuteBars", RankingMinuteBars)
            .AddWithValue("@RankingCalcCompression", RankingCalcCompression)
            .AddWithValue("@RankingCalcMinuteBars", RankingCalcMinuteBars)
            .AddWithValue("@RankingFilterMethod", RankingFilterMethod)
            .AddWithValue("@RankingFilterLimit", RankingFilterLimit)
            .AddWithValue("@RankingBarsRequired", RankingBarsRequired)
            .AddWithValue("@AssetClass", AssetClass)
            .AddWithValue("@MMType", MoneyManagementComponentID)
        End With
    End Sub

    ''' <summary>
    ''' Tries the update first. Zero affected rows (a new object with ID -1, or a row deleted since
    ''' loading) leads to an insert that assigns a new ID. The group row is written before the
    ''' properties are saved under the group's ID.
    ''' </summary>
    Private Sub Serialize(ByVal theConnection As SqlCeConnection)

        ' Try Update, if none exists, try insert
        Dim theSQL As New StringBuilder("UPDATE SystemGroup Set ")

        'SystemGroup: Modified, Name, Compression, Minutes, VolumeType, RankingComponentID, RankingCompression, RankingMinuteBars, RankingCalcCompression, RankingCalcMinuteBars, MMType)
        Modified = DateTime.Now
        ' Modified was just set to the current time, so AddParameters stores the save time rather
        ' than the loaded timestamp.
        theSQL.Append("Modified=@Modified,")
        theSQL.Append("Name=@Name,")
        theSQL.Append("Compression=@Compression,")
        theSQL.Append("Minutes=@Minutes,")
        theSQL.Append("VolumeType=@VolumeType,")
        theSQL.Append("RankingComponentID=@RankingComponentID,")
        theSQL.Append("RankingCompression=@RankingCompression,")
        theSQL.Append("RankingMinuteBars=@RankingMinuteBars,")
        theSQL.Append("RankingCalcCompression=@RankingCalcCompression,")
        theSQL.Append("RankingCalcMinuteBars=@RankingCalcMinuteBars,")
        theSQL.Append("RankingFilterMethod=@RankingFilterMethod,")
        theSQL.Append("RankingFilterLimit=@RankingFilterLimit,")
        theSQL.Append("RankingBarsRequired=@RankingBarsRequired,")
        theSQL.Append("AssetClass=@AssetClass,")
        theSQL.Append("MMType=@MMType WHERE ID=@ID")
        Using ceCommand As New SqlCeCommand(theSQL.ToString, theConnection)
            AddParameters(ceCommand)
            ceCommand.Parameters.AddWithValue("@ID", ID)
            ' Zero affected rows also covers a fresh object whose ID is -1. The value
            ' CreateNewRecord returns is not used here. If the insert does not yield an identity,
            ' m_ID keeps its prior value.
            If ceCommand.ExecuteNonQuery = 0 Then
                'Not existing record so add new
                Call CreateNewRecord(theConnection)
            End If
        End Using
        ' Runs after any insert, so the properties take the newly assigned ID. A properties object
        ' that is Nothing is skipped.
        If Not IsNothing(m_Properties) Then
            m_Properties.ID = ID
            m_Properties.Save()
        End If
    End Sub

    ''' <summary>
    ''' Inserts the row, then reads the identity on the same connection, stores it in m_ID and
    ''' returns it. Returns -2 and leaves m_ID unchanged when no row was inserted or the identity
    ''' comes back as DBNull.
    ''' </summary>
    Private Function CreateNewRecord(ByVal theConnection As SqlCeConnection) As Integer
        'SystemGroup: Modified, Name, Compression, Minutes, VolumeType, RankingComponentID, RankingCompression, RankingMinuteBars, RankingCalcCompression, RankingCalcMinuteBars, MMType)
        Dim theSQL As New StringBuilder("INSERT INTO SystemGroup (Modified, Name, Compression, Minutes, VolumeType, RankingComponentID, RankingCompression, RankingMinuteBars, RankingCalcCompression, RankingCalcMinuteBars, RankingFilterMethod, RankingFilterLimit ,RankingBarsRequired, AssetClass, MMType) VALUES (")
        Modified = DateTime.Now
        ' The fifteen placeholders match the column list position by position. MMType receives
        ' MoneyManagementComponentID.
        theSQL.Append("@Modified").Append(",")
        theSQL.Append("@Name").Append(",")
        theSQL.Append("@Compression").Append(",")
        theSQL.Append("@Minutes").Append(",")
        theSQL.Append("@VolumeType").Append(",")
        theSQL.Append("@RankingComponentID").Append(",")
        theSQL.Append("@RankingCompression").Append(",")
        theSQL.Append("@RankingMinuteBars").Append(",")
        theSQL.Append("@RankingCalcCompression").Append(",")
        theSQL.Append("@RankingCalcMinuteBars").Append(",")
        theSQL.Append("@RankingFilterMethod").Append(",")
        theSQL.Append("@RankingFilterLimit").Append(",")
        theSQL.Append("@RankingBarsRequired").Append(",")
        theSQL.Append("@AssetClass").Append(",")
        theSQL.Append("@MMType").Append(")")
        Using ceCommand As New SqlCeCommand(theSQL.ToString, theConnection)
            AddParameters(ceCommand)
            If ceCommand.ExecuteNonQuery > 0 Then
                'Get last ID
                ceCommand.Parameters.Clear()
                ' The command is reused after its insert parameters are cleared. @@IDENTITY
                ' returns the identity created by the last insert on this connection.
                ceCommand.CommandText = "SELECT @@IDENTITY AS ['ID']"
                Dim obj As Object = ceCommand.ExecuteScalar
                If Not IsDBNull(obj) Then
                    m_ID = Convert.ToInt32(obj)
                    Return m_ID
                End If
            End If
        End Using
        Return -2
    End Function

#End Region

#Region "Details about thing saved (id, name, ...."
    ''' <summary>
    ''' Read-only from outside the class. IDs come only from Load's argument or from the database
    ''' identity in CreateNewRecord.
    ''' </summary>
    Public ReadOnly Property ID() As Integer
        Get
            Return m_ID
        End Get
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            ' Null or empty values are ignored, so the name can be changed but never cleared.
            If Not String.IsNullOrEmpty(Value) Then
                m_Name = Value
            End If
        End Set
    End Property

    Public Property Modified() As DateTime
        Get
            Return m_Modified
        End Get
        Set(ByVal Value As DateTime)
            m_Modified = Value
        End Set
    End Property

    Public Property AssetClass() As Integer
        Get
            Return m_AssetClass
        End Get
        Set(ByVal Value As Integer)
            m_AssetClass = Value
        End Set
    End Property

    'replaces Compression and Minutes
    Public Property Compression() As dspCompression
        Get
            Return m_Compression
        End Get
        Set(ByVal Value As dspCompression)
            m_Compression = Value
        End Set
    End Property

    Public Property BarsRequired() As Integer
        Get
            Return m_BarsRequired
        End Get
        Set(ByVal Value As Integer)
            m_BarsRequired = Value
        End Set
    End Property

    Public Property VolumeType() As Integer
        Get
            Return m_VolumeType
        End Get
        Set(ByVal Value As Integer)
            m_VolumeType = Value
        End Set
    End Property

    Public Property MoneyManagementComponentID() As Integer
        Get
            Return m_MoneyManagementComponentID
        End Get
        Set(ByVal Value As Integer)
            m_MoneyManagementComponentID = Value
        End Set
    End Property

    Public Property RankingComponentID() As Integer
        Get
            Return m_RankingComponentID
        End Get
        Set(ByVal Value As Integer)
            m_RankingComponentID = Value
        End Set
    End Property

    Public Property RankingCompression() As Integer
        Get
            Return m_RankingCompression
        End Get
        Set(ByVal Value As Integer)
            m_RankingCompression = Value
        End Set
    End Property

    Public Property RankingMinuteBars() As Integer
        Get
            Return m_RankingMinuteBars
        End Get
        Set(ByVal Value As Integer)
            m_RankingMinuteBars = Value
        End Set
    End Property

    Public Property RankingCalcCompression() As Integer
        Get
            Return m_RankingCalcCompression
        End Get
        Set(ByVal Value As Integer)
            m_RankingCalcCompression = Value
        End Set
    End Property

    Public Property RankingCalcMinuteBars() As Integer
        Get
            Return m_RankingCalcMinuteBars
        End Get
        Set(ByVal Value As Integer)
            m_RankingCalcMinuteBars = Value
        End Set
    End Property

    Public Property RankingFilterMethod() As Integer
        Get
            Return m_RankingFilterMethod
        End Get
        Set(ByVal Value As Integer)
            m_RankingFilterMethod = Value
        End Set
    End Property

    Public Property RankingFilterLimit() As Double
        Get
            Return m_RankingFilterLimit
        End Get
        Set(ByVal Value As Double)
            m_RankingFilterLimit = Value
        End Set
    End Property

    Public Property RankingBarsRequired() As Integer
        Get
            Return m_RankingBarsRequired
        End Get
        Set(ByVal Value As Integer)
            m_RankingBarsRequired = Value
        End Set
    End Property

    Public Property SessionStartTime() As Integer
        Get
            Return m_SessionStartTime
        End Get
        Set(ByVal Value As Integer)
            m_SessionStartTime = Value
        End Set
    End Property

    Public Property SessionEndTime() As Integer
        Get
            Return m_SessionEndTime
        End Get
        Set(ByVal Value As Integer)
            m_SessionEndTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Deserialize replaces this object. Save saves whatever object is held here, under this
    ''' group's ID, unless it is Nothing.
    ''' </summary>
    Public Property Properties() As pcStrategyGroupProperties
        Get
            Return m_Properties
        End Get
        Set(ByVal objProperties As pcStrategyGroupProperties)
            m_Properties = objProperties
        End Set
    End Property
#End Region
End Class
