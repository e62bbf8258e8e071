Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.wad.wadconst

''' summary
''' This class is understood as a collection of key-value pairs.
''' In WAD there are semantic meanings of the keys "%NV%" and "%NM%"
''' Value %NV% means NO_VALUE. For example, this value is set in vitually all F4 lost if the key FIXVALS in 
''' the calling context is at indicated at something else than the left most column of the tuple.
''' Value %NM% quite the opposite means NOT Mandatory. It is assigned to the CONSTVALS of the DDTypeID
''' of the properties K_NOTMANDATORY and K_NOT_MANDATORY_IF_INITIAL
''' /summary
''' <summary>
''' Holds the entries behind one value picker. mContent stays Nothing until the first add, and
''' the read members treat Nothing as an empty set.
''' </summary>
Public Class WADKeyValueSet
	Implements IList

	Public mContent As ArrayList 'of WADKeyValue
	Public F4Key As String
	Private mIsKeyValue As Boolean = True
	Public ResultSubrc As Integer = 0
	Public ResultMessages As String
	''' summary
	''' Constructor
	''' /summary
	Public Sub New(ByVal iKey As String)
		F4Key = iKey
	End Sub
	Public Sub New(ByVal iKey As String, ByVal iIsKeyValue As Boolean)
		F4Key = iKey
		mIsKeyValue = iIsKeyValue
	End Sub
	Public Sub New(ByVal iCopyFrom As WADKeyValueSet)
		F4Key = iCopyFrom.F4Key
		mIsKeyValue = iCopyFrom.mIsKeyValue
		ResultSubrc = iCopyFrom.ResultSubrc
		ResultMessages = iCopyFrom.ResultMessages
		If Not iCopyFrom.mContent Is Nothing Then
			' ArrayList.Clone is shallow, so both sets share the same WADKeyValue objects, and
			' editing an entry through the copy also changes the source.
			mContent = CType(iCopyFrom.mContent.Clone(), ArrayList)
		End If
	End Sub
	''' <param name="iCloneNV">if set, the data object representing '%NV%' will also the cloned and thus be changeable!</param>
	Public Sub New(ByVal iCopyFrom As WADKeyValueSet, ByVal iCloneNV As Boolean)
		F4Key = iCopyFrom.F4Key
		mIsKeyValue = iCopyFrom.mIsKeyValue
		ResultSubrc = iCopyFrom.ResultSubrc
		ResultMessages = iCopyFrom.ResultMessages
		' Unlike the single-argument copy constructor, this one never leaves mContent as
		' Nothing, even when the source has no content.
		mContent = New ArrayList
		If Not iCopyFrom.mContent Is Nothing Then
			mContent = CType(iCopyFrom.mContent.Clone(), ArrayList)
			If iCloneNV Then
				' The lookup runs on the fresh clone, so only the first "%NV%" entry is
				' replaced by a private copy. All other entries stay shared with the source.
				Dim foundNV As Integer = getValueKeyIndex("%NV%")
				If foundNV > -1 Then
					mContent.Item(foundNV) = New WADKeyValue(CType(mContent.Item(foundNV), WADKeyValue))
				End If
			End If
		End If
	End Sub
	''' summary
	''' content freely available for identifiing a light-weight input help
	''' /summary
	Public ReadOnly Property isKeyValue() As Boolean
		Get
			Return mIsKeyValue
		End Get
	End Property
	Private Sub assureContentSet()
		If mContent Is Nothing Then
			mContent = New ArrayList(10)
		End If
	End Sub
	Public Function GetFirstEntry() As WADKeyValue
		If mContent Is Nothing Then
			Return Nothing
		End If
		Dim enumerator As IEnumerator = mContent.GetEnumerator
		If enumerator.MoveNext Then
			Return CType(enumerator.Current, WADKeyValue)
		End If
		Return Nothing
	End Function
	Public Sub SetReturn(ByVal iSubrc As Integer, ByVal eMessages As String)
		ResultSubrc = iSubrc
		ResultMessages = eMessages
	End Sub
	''' summary
	''' Add a key-value pair
	''' /summary
	Public Function Add(ByVal ID As Long, ByVal SORTID As Long, ByVal iF4Key As String, ByVal KEYVALUE As String, ByVal CAPTION As String, ByVal DESCRIPTION As String, ByVal VOLATILE As Boolean, ByVal TMSTMP As DateTime, ByVal F4TYPE As String, ByVal ARTIFICIAL As Boolean) As WADKeyValue
		If mContent Is Nothing Then
			mContent = New ArrayList(20)
		End If
		Dim theNewEntry As New WADKeyValue(ID, SORTID, KEYVALUE, CAPTION, VOLATILE, TMSTMP, F4TYPE, ARTIFICIAL, mIsKeyValue)
		mContent.Add(theNewEntry)
		Return theNewEntry
	End Function
	Public ReadOnly Property Count() As Integer
		Get
			If mContent Is Nothing Then
				Return 0
			Else
				Return mContent.Count
			End If
		End Get
	End Property
	Public Sub Add(ByVal iKeyValue As WADKeyValue)
		assureContentSet()
		' The set's flag overwrites the item's own flag. An item added to two sets keeps the
		' flag of the last one.
		iKeyValue.isKeyValue = mIsKeyValue
		mContent.Add(iKeyValue)
	End Sub
	''' summary
	''' check if an item for a specific keyvalues exists in the given list itheList
	''' parameter name="itheList">a list of key value pairs</parameter>
	''' parameter name="iTestKey">key value to check for existence</parameter>
	''' returns>true if an entry with value "iTestKey" exists in the list</returns>
	''' /summary
	Public Shared Function hasKeyValue(ByVal itheList As IList, ByVal iTestKey As String) As Boolean
		' itheList must not be Nothing, and every element must implement IBExCBItemKeyText or
		' the cast throws. VB string "=" treats Nothing and "" as equal, so a Nothing key
		' matches an empty search key.
		Dim enumerator As IEnumerator = itheList.GetEnumerator
		While True
			If Not enumerator.MoveNext Then
				Return False
			End If
			Dim aItem As dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText = CType(enumerator.Current, dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText)
			If aItem.getKey = iTestKey Then
				Return True
			End If
		End While
		Return False
	End Function

	''' summary
	''' check if an item for a specific keyvalues exists in own list
	''' parameter name="iTestKey">key value to check for existence</parameter>
	''' returns>true if an entry with value "iTestKey" exists in the list</returns>
	''' /summary
	Friend Function hasKeyValue(ByVal iTestKey As String) As Boolean
		If mContent Is Nothing Then
			Return False
		End If
		Dim enumerator As IEnumerator = mContent.GetEnumerator
		While True
			If Not enumerator.MoveNext Then
				Return False
			End If
			Dim aItem As WADKeyValue = CType(enumerator.Current, WADKeyValue)
			If aItem.KeyValue = iTestKey Then
				Return True
			End If
		End While
		Return False
	End Function

	''' summary
	''' get a specific key value
	''' parameter name="itheList">a list of key value pairs</parameter>
	''' parameter name="iTestKey">key value to retrieve</parameter>
	''' returns>entry with value "iTestKey" or nothing drop if this key value does not exist.</returns>
	''' /summary
	Public Shared Function GetValueKey(ByVal itheList As IList, ByVal iTestKey As String) As dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText
		' Unlike the shared hasKeyValue, a Nothing list yields Nothing instead of throwing.
		If itheList Is Nothing Then
			Return Nothing
		End If
		Dim enumerator As IEnumerator = itheList.GetEnumerator
		While enumerator.MoveNext
			Dim aItem As dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText = CType(enumerator.Current, dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText)
			If aItem.getKey = iTestKey Then
				Return aItem
			End If
		End While
		Return Nothing
	End Function
	''' summary
	''' get a specific key value
	''' parameter name="iTestKey">key value to retrieve</parameter>
	''' returns>entry with value "iTestKey" or nothing drop if this key value does not exist.</returns>
	''' /summary
	Friend Function GetValueKey(ByVal iTestKey As String) As WADKeyValue
		If mContent Is Nothing Then
			Return Nothing
		End If
		Dim enumerator As IEnumerator = mContent.GetEnumerator
		While enumerator.MoveNext
			Dim kv As WADKeyValue = CType(enumerator.Current, WADKeyValue)
			' Returns the first match only. Duplicate keys after it are never reached.
			If kv.KeyValue = iTestKey Then
				Return kv
			End If
		End While
		Return Nothing
	End Function
	''' summary
	''' get the index of a specific key value
	''' parameter name="iTestKey">key value to retrieve</parameter>
	''' returns>index of a given key value.</returns>
	''' /summary
	Public Function getValueKeyIndex(ByVal iTestKey As String) As Integer
		' Returns -1 both when there is no content and when the key is absent. For duplicate
		' keys it gives the first position, e.g. keys A, B, A searched for "A" gives 0.
		If mContent Is Nothing Then
			Return -1
		End If
		Dim index As System.Int32 = 0
		Dim enumerator As IEnumerator = mContent.GetEnumerator
		While enumerator.MoveNext
			If CType(enumerator.Current, WADKeyValue).KeyValue = iTestKey Then
				Return index
			End If
			index = index + 1
		End While
		Return -1
	End Function

#Region "WADKeyValue Set"

	Public Sub EndInit()
	End Sub

	Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
		If mContent Is Nothing Then
			Return
		End If
	End Sub

	Private ReadOnly Property System_Collections_ICollection_Count As System.Int32 Implements System.Collections.ICollection.Count
		Get
			Return Me.Count
		End Get
	End Property

	Public ReadOnly Property IsSynchronized() As System.Boolean Implements System.Collections.ICollection.IsSynchronized
		Get
			Return False
		End Get
	End Property

	Public ReadOnly Property SyncRoot() As System.Object Implements System.Collections.ICollection.SyncRoot
		Get
			' IsSynchronized is False. Callers that lock must lock on this object.
			Return Me
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		' Creates the list, so enumerating a set that was never filled yields nothing instead
		' of failing. mContent is no longer Nothing afterwards.
		assureContentSet()
		Log.Debug.Assert(mContent IsNot Nothing, "No information provided", "")
		Return mContent.GetEnumerator()
	End Function

	Public Function Add1(ByVal value As Object) As Int32
		assureContentSet()
		' Accepts any object and leaves isKeyValue alone. The typed lookups cast every element
		' to WADKeyValue and throw on anything else.
		Return mContent.Add(value)
	End Function

	Private Function System_Collections_IList_Add(ByVal value As Object) As Int32 Implements System.Collections.IList.Add
		Return Add1(value)
	End Function

	Public Sub Clear() Implements System.Collections.IList.Clear
		If mContent Is Nothing Then
			Return
		End If
		mContent.Clear()
	End Sub

	Public Function Contains(ByVal value As Object) As System.Boolean Implements System.Collections.IList.Contains
		If mContent Is Nothing Then
			Return False
		End If
		Return mContent.Contains(value)
	End Function

	Public Function IndexOf(ByVal value As Object) As System.Int32 Implements System.Collections.IList.IndexOf
		If mContent Is Nothing Then
			Return -1
		End If
		Return mContent.IndexOf(value)
	End Function

	Public Sub Insert(ByVal index As Int32, ByVal value As Object) Implements System.Collections.IList.Insert
		If mContent Is Nothing Then
			assureContentSet()
		End If
		mContent.Insert(index, value)
	End Sub

	Public ReadOnly Property IsFixedSize() As System.Boolean Implements System.Collections.IList.IsFixedSize
		Get
			Return False
		End Get
	End Property

	Public ReadOnly Property IsReadOnly() As System.Boolean Implements System.Collections.IList.IsReadOnly
		Get
			Return False
		End Get
	End Property

	Public Property Item(ByVal index As Int32) As System.Object Implements System.Collections.IList.Item
		Get
			If mContent Is Nothing Then
				Return Nothing
			End If
			' With no content every index returns Nothing. With content, an out-of-range index
			' throws.
			Return mContent.Item(index)
		End Get
		Set(ByVal Value As System.Object)
			' This setter, Remove and RemoveAt require content to exist. They do not create
			' the list first.
			mContent.Item(index) = Value
		End Set
	End Property


	Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
		mContent.Remove(value)
	End Sub

	Public Sub RemoveAt(ByVal index As Int32) Implements System.Collections.IList.RemoveAt
		mContent.RemoveAt(index)
	End Sub
#End Region
End Class

''' <summary>
''' One picker entry. "%NV%" and "%NM%" keys are shown by their fixed texts.
''' </summary>
Public Class WADKeyValue
	Implements dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemColor 'for ValueKeySelectionDialog
	Implements dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText

	''' <summary>
	''' Set by the owning set when the item is added through Add(WADKeyValue) or the typed Add.
	''' </summary>
	Public isKeyValue As Boolean = True
	Friend mId As Int64
	Friend mSortid As Int64
	Public mArtificial As Boolean 'true if this item must not be offered for selection although may occur in lists
	'of selectable items, but, e.g. for substitutes/optionals/prerequisites handling
	Public mF4Type As String
	Friend mTMSTMP As DateTime

	Public KeyValue As String
	''' <summary>
	''' Stored after the marker mapping in Text, so it never holds "%NV%" or "%NM%".
	''' </summary>
	Private mText As String

#Region "Interface IBExCBItemKeyText"
	''' summary
	''' get the key of the item of the control
	''' /summary
	Public Function getKey() As String _
		Implements dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText.getKey
		Return KeyValue
	End Function
	''' summary
	''' f the text was not set at initialation time, simply the value is returned
	''' /summary
	Public Function getText() As String _
		Implements dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText.getText
		Return mText
	End Function
	''' summary
	''' return Light Gray BackColor is item is artificial
	''' /summary
	Public Property BackColor() As System.Drawing.Color Implements dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemColor.BackColor
		Get
			' The setter ignores values. Colour follows only mArtificial, and Color.Empty
			' leaves the control's default.
			If mArtificial Then 'artificial items are accessible, but in another colour which disgives the fact
				Return Color.LightGray
			Else
				Return Color.Empty
			End If
		End Get
		Set(ByVal Value As System.Drawing.Color)
		End Set
	End Property
	''' summary
	''' for combo box
	''' /summary
	Public Function getDisplayKey() As String Implements dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText.getDisplayKey
		Return KeyValue
	End Function

	''' summary
	''' for combo box
	''' /summary
	Public Function getDisplayText() As String Implements dramevel.bi.et.wad.ui.Controls.BExBCTwoColumnDD.IBExCBItemKeyText.getDisplayText
		' VB "=" treats Nothing like String.Empty, so an item whose text was never set also
		' falls back to its key.
		If mText = String.Empty Then
			Return KeyValue
		Else
			Return mText
		End If
	End Function

#End Region

	Public Sub New(ByVal ID As Long, ByVal SORTID As Long, ByVal iKeyValue As String, ByVal CAPTION As String, ByVal VOLATILE As Boolean, ByVal TMSTMP As DateTime, ByVal F4TYPE As String, ByVal ARTIFICIAL As Boolean, ByVal iIsKeyValue As Boolean)
		mId = ID
		mSortid = SORTID
		KeyValue = iKeyValue
		' Goes through the Text setter, so a caption of "%NV%" or "%NM%" is stored as the
		' fixed text.
		Text = CAPTION
		mArtificial = ARTIFICIAL
		mTMSTMP = TMSTMP
		mF4Type = F4TYPE
		isKeyValue = iIsKeyValue
	End Sub
	Public Sub New()
	End Sub
	Public Sub New(ByVal iWADKeyValue As WADKeyValue)
		CopyFrom(iWADKeyValue)
	End Sub
	''' <summary>
	''' Copies key, text, both ids, the artificial flag and isKeyValue. mF4Type and mTMSTMP keep
	''' their defaults.
	''' </summary>
	Public Sub CopyFrom(ByVal iWADKEyVAlue As WADKeyValue)
		KeyValue = iWADKEyVAlue.KeyValue
		Text = iWADKEyVAlue.Text
		mSortid = iWADKEyVAlue.mSortid
		mId = iWADKEyVAlue.mId
		mArtificial = iWADKEyVAlue.mArtificial
		isKeyValue = iWADKEyVAlue.isKeyValue
	End Sub
	''' summary
	''' check the input: if the text is clearly a key, replace it with the fix text,
	''' otherwise use as is
	''' /summary
	Public Property Text() As String
		Get
			Return mText
		End Get
		Set(ByVal Value As String)
			' The mapping tests the text being assigned, not KeyValue.
			If Value = "%NV%" Then
				mText = GlobalConst.cNOVALUEFixText
			ElseIf Value = "%NM%" Then
				mText = GlobalConst.cMANDATORYFixText
			Else
				mText = Value
			End If
		End Set
	End Property
	''' <summary>
	''' Pickers that call ToString show the same text as DisplayText.
	''' </summary>
	Public Overrides Function ToString() As String
		Return DisplayText
	End Function
	''' <summary>represents the Text returned by Text or KeyValue if so required, bound to NODISP and setting the flag</summary>
	Public ReadOnly Property DisplayText() As String
		Get
			' Marker entries show only their text, even in a key-value set.
			If KeyValue = "%NV%" Then
				Return Text
			ElseIf KeyValue = "%NM%" Then
				Return Text
			ElseIf Not Me.isKeyValue Then
				Return KeyValue
			Else
				Return BExTextServices.DisplayText(KeyValue, Text)
			End If
		End Get
	End Property
End Class
