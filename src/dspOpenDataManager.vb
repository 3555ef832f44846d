Imports System.IO
Imports System.Reflection
Imports pmInterface
Imports pmStruct.pmData
''' <summary>
''' Process-wide cache of open-data plug-ins, keyed by component ID. A successfully created instance
''' is reused until DisposeAll runs.
''' </summary>
Public Class dspOpenDataManager
	'Since we may support more than one open data medium at a time we need a way to uniquely identify each.
	'Store the open data classes in a sorted list.   We can use the component ID as of COMPONENT INFO table
	'as the unique id and key for the list.
	'Instead of constantly loading the list we'll use a property to self initialize it once per session.
	Private Shared _OpenDataCollection As SortedList(Of Integer, IpmOpenData)
	Public Sub New()
	End Sub

    'Instantiates an instance of the class.
    Private Shared Function InitializeObject(ByVal cp As pmStruct.pmData.ComponentInfo,
                                             ByRef err As String) As IpmOpenData

        err = Nothing
		' On every failure this returns Nothing and sets err. A missing file is reported without
		' trying to load it.
		If Not IO.File.Exists(cp.DLLName) Then
			err = "The component " & cp.DLLName & " does not exist."
			Return Nothing
		End If
		Try
			' When the class is not in the assembly, CreateInstance returns Nothing. The
			' Initialize call then fails, and its message ends up in err.
			Dim openData As IpmOpenData = CType(Assembly.LoadFrom(cp.DLLName).CreateInstance(cp.DLLClass), IpmOpenData)
			openData.Initialize()
			Return openData
		Catch ex As Exception
			err = ex.Message
		End Try
		Return Nothing

	End Function

	Private Shared Property OpenDataCollection As SortedList(Of Integer, IpmOpenData)
		Get
			Return _OpenDataCollection
		End Get
		Set
			_OpenDataCollection = Value
		End Set
	End Property


	Public Shared Function GetOpenDataAPI(ByVal componentId As Integer) As IpmOpenData
		'This will lazy load the open data component.
		'It will lazy load the dll and instantiate the class only once per session.

		'Check to see if we have already created it.  If so simple return that instance.
		If OpenDataCollection Is Nothing Then OpenDataCollection = New SortedList(Of Integer, IpmOpenData)
		If OpenDataCollection.ContainsKey(componentId) Then
			Return OpenDataCollection(componentId)
		End If

		'It is not in our collection, instantiate an instance and add it.
		Dim dataDLL = New dspStrategy()
		Dim cp As pmStruct.pmData.ComponentInfo = dataDLL.ComponentByID(componentId)
		Dim errMsg As String = ""
		' InitializeObject resets errMsg to Nothing. VB compares Nothing as equal to "", so a
		' success passes the check below.
		Dim oAPIReturn As IpmOpenData = InitializeObject(cp, errMsg)

		'Did we get an error?
		If errMsg <> "" Then Throw New Exception(errMsg)

		' Failures are not cached, so the next call for this ID tries the load again.
		If oAPIReturn Is Nothing Then
			Throw New Exception("Unable to create an instance of " & cp.DLLName)
		End If

		'Add this object to our collection and return it's value.
		OpenDataCollection.Add(componentId, oAPIReturn)
		Return OpenDataCollection(componentId)

	End Function

	Public Shared Sub DisposeAll()
		'Disposes of all instances in the collection and clears the collection.
		'Be sure you no longer need the collection at the time of calling this sub.
		'The next time you access the collection it is orange-fresh and new and completely reloaded from db.
		If OpenDataCollection Is Nothing Then Exit Sub

		' Instances are disposed, but assemblies loaded with LoadFrom stay loaded in the
		' AppDomain. Setting the list to Nothing makes the next GetOpenDataAPI rebuild it.
		For Each op As IpmOpenData In OpenDataCollection.Values
			If op IsNot Nothing Then op.Dispose()
		Next
		OpenDataCollection.Clear()
		OpenDataCollection = Nothing
	End Sub

End Class
