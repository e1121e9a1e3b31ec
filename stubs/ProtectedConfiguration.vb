' Stand-in for the RsaProtectedConfigurationProvider on Mono, whose sections Mono can't read back
' ("Symmetric algorithm is not specified"). The program's App.config redefines the provider of
' that name with this class. It really encrypts: each section is encrypted with a new AES key,
' and that key with the RSA key kept in the key container keyContainerName; Decrypt reads back
' what Encrypt wrote.
Option Strict On
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Namespace WelveTias.Configuration

    Public Class RsaProtectedConfigurationProvider
        Inherits ProtectedConfigurationProvider

        Private KeyContainerName As String = "WelveTiasConfigurationKey"

        Public Overrides Sub Initialize(name As String, config As NameValueCollection)
            If config IsNot Nothing AndAlso Not String.IsNullOrEmpty(config("keyContainerName")) Then KeyContainerName = config("keyContainerName")
            If config IsNot Nothing Then config.Remove("keyContainerName")
            MyBase.Initialize(name, config)
        End Sub

        Private Function Rsa() As RSACryptoServiceProvider
            Return New RSACryptoServiceProvider(2048, New CspParameters() With {.KeyContainerName = KeyContainerName})
        End Function

        Public Overrides Function Encrypt(node As XmlNode) As XmlNode
            Using aes As Aes = Aes.Create(), rsaKey = Rsa()
                Dim plain = Encoding.UTF8.GetBytes(node.OuterXml)
                Dim cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                Dim doc As New XmlDocument()
                Dim data = doc.CreateElement("EncryptedData")
                AddValue(data, "CipherKey", rsaKey.Encrypt(aes.Key, True))
                AddValue(data, "IV", aes.IV)
                AddValue(data, "CipherValue", cipher)
                doc.AppendChild(data)
                Return doc.DocumentElement
            End Using
        End Function

        Public Overrides Function Decrypt(encryptedNode As XmlNode) As XmlNode
            Using aes As Aes = Aes.Create(), rsaKey = Rsa()
                aes.Key = rsaKey.Decrypt(Value(encryptedNode, "CipherKey"), True)
                aes.IV = Value(encryptedNode, "IV")
                Dim cipher = Value(encryptedNode, "CipherValue")
                Dim doc As New XmlDocument()
                doc.PreserveWhitespace = True
                doc.LoadXml(Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length)))
                Return doc.DocumentElement
            End Using
        End Function

        Private Shared Sub AddValue(parent As XmlElement, name As String, bytes As Byte())
            parent.AppendChild(parent.OwnerDocument.CreateElement(name)).InnerText = Convert.ToBase64String(bytes)
        End Sub

        Private Shared Function Value(node As XmlNode, name As String) As Byte()
            Return Convert.FromBase64String(node.SelectSingleNode("descendant-or-self::EncryptedData/" & name).InnerText)
        End Function
    End Class

End Namespace
