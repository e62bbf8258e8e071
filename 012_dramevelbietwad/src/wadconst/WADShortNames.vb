' Keeps one process-wide map from tag names to generic names, filled once from an XML tag list and
' read through def. InitShortNames must run before def is read, or def's assertion fails.
Imports System.Xml
Imports dramevel.bi.et.common.appl

Namespace wadconst
    Public Class WADShortNames
        Inherits System.Collections.Specialized.StringDictionary

        Public Shared ReadOnly Property def() As WADShortNames
            Get
                Log.Trace.Assert(mInitialized, "Using Shortnames uninitialized!")
                Return sDef
            End Get
        End Property

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Every bi:TAG element anywhere in the document adds its name attribute as key and its
        ''' genericname as value, with the prefix resolved by insmgr. A repeated name makes Add
        ''' throw.
        ''' </summary>
        Public Shared Sub InitShortNames(ByVal iTagList As XmlDocument, ByVal insmgr As XmlNamespaceManager)
            Dim mElem As XmlElement
            SyncLock sDef
                If sDef.Keys.Count > 0 Then
                    Log.Debug.Fail("Multiple initialization !?", "")
                    Exit Sub
                End If

                Dim mList As XmlNodeList
                mList = iTagList.SelectNodes("//bi:TAG", insmgr)
                For Each mElem In mList
                    sDef.Add(mElem.GetAttribute("name"), mElem.GetAttribute("genericname"))
                Next
                If sDef.Keys.Count = 0 Then
                    Log.Push(Log.Level.Warning, " Empty TagList in initialization of WADTLSimpleParse::WADShortNames", Nothing)
                End If
                ' Set even when no tags were found, so def then works over an empty map, and a
                ' later call still gets past the count guard and may fill it.
                mInitialized = True
            End SyncLock
        End Sub

        Private Shared mInitialized As Boolean = False
        Private Shared sDef As WADShortNames = New WADShortNames()
    End Class
End Namespace
