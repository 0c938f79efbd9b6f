' Holds one advertisement record mapped from the JSON array by data-contract serialization;
' addtype selects the click action and urlnet its target.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class clsAdvertise

    <DataMember()> _
    Public Property title As String

    <DataMember()> _
    Public Property tagtitle As String

    <DataMember()> _
    Public Property descr As String = ""

    <DataMember()> _
    Public Property cls As String

    <DataMember()> _
    Public Property urlnet As String

    <DataMember()> _
    Public Property addtype As String = ""

End Class
