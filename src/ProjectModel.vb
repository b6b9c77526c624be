' Holds a project's observable text objects plus one active reference.
Imports System.Collections.ObjectModel

Public Class ProjectModel
    Public Property TextObjects As New ObservableCollection(Of TextObject)
    ' 初期値はNothing
    Public Property ActiveTextObject As TextObject
End Class
