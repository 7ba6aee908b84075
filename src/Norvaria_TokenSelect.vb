Imports System.IO
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Certificate picker. Lists the personal-store certificates with a private key (the set of
''' SignTokenEx.GetAllTokenOfMerchant), limited to _onlyTaxcode or _CustomerTaxCode when set.
''' "Chọn" puts the chosen serial in Funtion.selectedTokenSerialNumber; closing otherwise leaves it "".
''' </summary>
Public Class Norvaria_TokenSelect
    Public _onlyTaxcode As String = ""
    Public _CustomerTaxCode As String = ""

    ''' <summary>
    ''' The serial is cleared first, so closing the form by any path other than OK leaves
    ''' Funtion.selectedTokenSerialNumber as "".
    ''' </summary>
    Private Sub Norvaria_TokenSelect_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Funtion.selectedTokenSerialNumber = ""
        Try
            Me.Icon = New Icon(Path.Combine(Application.StartupPath, "applogo.ico"))
        Catch ex As Exception
        End Try

        ' _onlyTaxcode wins over _CustomerTaxCode, and appending "" turns Nothing into "". When
        ' both are empty, GetAllTokenOfMerchant lists every certificate that has a private key.
        Dim taxCode As String = If(String.IsNullOrEmpty(_onlyTaxcode), _CustomerTaxCode, _onlyTaxcode) & ""
        If taxCode <> "" Then lblTaxCode.Text = "MST: " & taxCode
        Dim certs As X509Certificate2Collection = Nothing
        Try
            certs = New SignTokenEx().GetAllTokenOfMerchant(taxCode, False)
        Catch ex As Exception
            Util.WriteLogs(False, "Norvaria_TokenSelect", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
        ' certs stays Nothing only when the call above threw, and the list is then left empty.
        If certs Is Nothing Then Exit Sub
        For Each cert As X509Certificate2 In certs
            ' Columns in order are subject CN, tax code, issuer CN, valid from, valid to and
            ' serial. btnOK_Click reads the serial by its index, 5.
            Dim item As New ListViewItem(New String() {cert.GetNameInfo(X509NameType.SimpleName, False), SignTokenEx.GetTaxCodeOf(cert), cert.GetNameInfo(X509NameType.SimpleName, True),
                                                       cert.NotBefore.ToString("dd/MM/yyyy"), cert.NotAfter.ToString("dd/MM/yyyy"), cert.SerialNumber})
            ' Validity here is judged by the machine clock, not by SignTokenEx.dateNow. Greyed
            ' rows can still be chosen.
            If cert.NotAfter < Now Or cert.NotBefore > Now Then item.ForeColor = Color.Gray
            lvToken.Items.Add(item)
        Next
        ' The first row is preselected so OK works without a click.
        If lvToken.Items.Count > 0 Then lvToken.Items(0).Selected = True
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click, lvToken.DoubleClick
        ' With nothing selected the click is ignored and the dialog stays open.
        If lvToken.SelectedItems.Count = 0 Then Exit Sub
        Funtion.selectedTokenSerialNumber = lvToken.SelectedItems(0).SubItems(5).Text
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
