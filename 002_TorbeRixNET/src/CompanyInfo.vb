' Holds the deployment settings for one company: display texts, server addresses, startup pages
' and feature switches. Instances are read from Resources\companyInfo.xml or
' Resources\companyInfo.dat in the executable's folder, and written back to a caller-given path in
' the same two formats. The XML loader rejects files lacking required values and derives
' HideLevel2 after reading. The binary loader returns whatever it deserializes without checks.
' Both loaders return Nothing instead of throwing.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows
Imports System.Xml.Serialization

''' <summary>
''' The attribute is needed only by the BinaryFormatter used in LoadCompanyInfoDAT and
''' SaveCompanyInfoDAT; XmlSerializer does not require it.
''' </summary>
<Serializable()>
Public Class CompanyInfo

    Public Property ProductName As String

    Public Property Name As String

    Public Property DisplayName As String

    Public Property About As String

    Public Property ForgotPasswordLive As String

    Public Property WebSite As String

    Public Property Copyright As String

    Public Property StartupPage As String

    Public Property WebReports As String

    Public Property RedirectASP As String

    Public Property Languages As ObservableCollection(Of String)

    Public Property defServerDemo As String
    Public Property altServerDemo As String
    Public Property defServerLive As String
    Public Property altServerLive As String

    'Показвай валутни взаимоотношения
    Public Property CurrRelations As Boolean

    'Показвай преобразувател
    Public Property CurrConvertor As Boolean

    'Скрил акаунтите в MarketWatch
    Public Property ScrillAcc As Boolean
    'MT4 акаунтите в MarketWatch
    Public Property MT4Acc As Boolean
    'TorbeRix акаунтите в MarketWatch
    Public Property DTAcc As Boolean
    Public Property TimeShift As Integer
    Public Property SpreadBetting As Boolean
    ''' <summary>
    ''' These initializers run in the parameterless constructor XmlSerializer uses, so a value whose
    ''' element is absent from the XML keeps its default here.
    ''' </summary>
    Public Property DefaultSkin As String = "Default"
    Public Property DefaultChartSkin As String = "BlueRed"
    Public Property AdvertiseASP As String = ""
    Public Property ContestName As String = ""
    ''' <summary>
    ''' XmlIgnore keeps this out of the XML file, but BinaryFormatter still stores it, so a .dat
    ''' file carries whatever value was saved.
    ''' </summary>
    <XmlIgnore()> Public Property HideLevel2 As Boolean = False

    Public Shared Function LoadCompanyInfoXML() As CompanyInfo
        Dim xs As New XmlSerializer(GetType(CompanyInfo))

        Dim retVal As CompanyInfo = Nothing
        ' Resolved from the running process's main module, so the Resources folder is looked up
        ' beside the executable whatever the current directory is.
        Dim exeFolder As String = IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName)
        Try
            ' To read the file, create a FileStream.
            Dim companyInfoFileName As String = $"{exeFolder}\Resources\companyInfo.xml"
            If IO.File.Exists(companyInfoFileName) Then
                Using companyInfoFileStream As New FileStream(companyInfoFileName, FileMode.Open, FileAccess.Read)
                    Dim info As CompanyInfo = CType(xs.Deserialize(companyInfoFileStream), CompanyInfo)
                    If info IsNot Nothing Then
                        ' If any of these nine strings is null or empty, the whole file is
                        ' rejected; WebSite, DisplayName, Languages and the other members are
                        ' optional.
                        If String.IsNullOrEmpty(info.Name) Or
                            String.IsNullOrEmpty(info.RedirectASP) Or
                            String.IsNullOrEmpty(info.defServerDemo) Or
                            String.IsNullOrEmpty(info.altServerDemo) Or
                            String.IsNullOrEmpty(info.defServerLive) Or
                            String.IsNullOrEmpty(info.altServerLive) Or
                            String.IsNullOrEmpty(info.About) Or
                            String.IsNullOrEmpty(info.StartupPage) Or
                            String.IsNullOrEmpty(info.Copyright) Then

                            retVal = Nothing
                        Else
                            retVal = info
                        End If
                    End If
                    ' HideLevel2 is never read from XML, so it is derived here: spread-betting
                    ' setups hide level 2.
                    info.HideLevel2 = info.SpreadBetting
                    companyInfoFileStream.Close()
                End Using
            End If
        Catch e As Exception
            ' A missing file, malformed XML or I/O error only logs the message and returns
            ' Nothing; the caller must treat Nothing as "no usable company data".
            Util1.WriteToErrorLog($"LoadCompanyInfoXML: {e.Message}")
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' FileMode.Create overwrites any existing file; failures are shown in a message box instead of
    ''' being thrown.
    ''' </summary>
    Public Sub SaveCompanyInfoXML(filePath As String)
        Try
            Dim serializer As New XmlSerializer(GetType(CompanyInfo))
            ' Writing Serialized XML To A File.
            Using writer As New FileStream(filePath, FileMode.Create)
                serializer.Serialize(writer, Me)
                writer.Close()
            End Using
        Catch ex As Exception
            MessageBox.Show("Error occurred while saving file, " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the XML loader, no required fields are checked here, and every exception is discarded
    ''' silently, returning Nothing.
    ''' </summary>
    Public Shared Function LoadCompanyInfoDAT() As CompanyInfo
        Dim formatter As New BinaryFormatter()

        Dim exeFolder As String = IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName)
        Try
            Dim companyInfoFileName As String = $"{exeFolder}\Resources\companyInfo.dat"
            If IO.File.Exists(companyInfoFileName) Then
                Using companyInfoFileStream As New FileStream(companyInfoFileName, FileMode.Open)
                    Dim info = CType(formatter.Deserialize(companyInfoFileStream), CompanyInfo)
                    companyInfoFileStream.Close()
                    Return info
                End Using
            End If
        Catch e As Exception
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Writes the binary counterpart that LoadCompanyInfoDAT reads; the file must be placed in
    ''' Resources\companyInfo.dat to be found.
    ''' </summary>
    Public Sub SaveCompanyInfoDAT(filePath As String)
        Try
            Dim formatter As BinaryFormatter = New BinaryFormatter()
            Using writer As New FileStream(filePath, FileMode.Create)
                formatter.Serialize(writer, Me)
                writer.Close()
            End Using
        Catch ex As Exception
            MessageBox.Show("Error occurred while saving file, " & ex.Message)
        End Try
    End Sub

End Class
