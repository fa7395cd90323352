Imports System.IO
Imports System.Reflection

Namespace PrinoRen.Common.Utils

    ''' <summary>
    ''' verify calls getProvidersFromDirectory each time, so every verification scans the folder and
    ''' creates new provider instances.
    ''' </summary>
    Public Class ProvidersHelper

        ''' <summary>
        ''' The crypto providers of the assemblies in a folder, keyed by their names.
        ''' </summary>
        Public Shared Function getProvidersFromDirectory(ByVal folder As String) As Dictionary(Of String, IBaseCryptoProvider)
            Dim providers As New Dictionary(Of String, IBaseCryptoProvider)
            ' A missing folder throws before any file is read.
            If Not Directory.Exists(folder) Then
                Throw New ProvidersNotFoundException("No providers folder: " & folder)
            End If
            ' Only the folder's own .dll files are scanned, not its subfolders.
            For Each file In Directory.GetFiles(folder, "*.dll")
                Dim assembly As Assembly
                Try
                    ' GetAssemblyName reads the name without loading the file; for a DLL that is
                    ' not a .NET assembly it throws BadImageFormatException, and the Catch below
                    ' skips that file.
                    Dim name = AssemblyName.GetAssemblyName(file).FullName
                    ' An assembly already loaded keeps its types, so its providers stay IBaseCryptoProvider.
                    assembly = If(AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.FullName = name), Assembly.LoadFrom(file))
                    ' Only concrete classes are created, and Activator needs each one to have a
                    ' public parameterless constructor.
                    For Each providerType In assembly.GetTypes().Where(Function(t) GetType(IBaseCryptoProvider).IsAssignableFrom(t) AndAlso t.IsClass AndAlso Not t.IsAbstract)
                        Dim provider = CType(Activator.CreateInstance(providerType), IBaseCryptoProvider)
                        ' On a duplicate name, the provider found later in GetFiles order replaces
                        ' the earlier one.
                        providers(provider.Name) = provider
                    Next
                Catch ex As Exception When TypeOf ex Is BadImageFormatException OrElse TypeOf ex Is ReflectionTypeLoadException
                End Try
            Next
            ' An empty result throws instead of returning an empty dictionary.
            If providers.Count = 0 Then
                Throw New ProvidersNotFoundException("No providers in " & folder)
            End If
            Return providers
        End Function

        ''' <summary>
        ''' The first signed object that one of the folder's providers verifies.
        ''' </summary>
        Public Shared Function verify(ByVal content As Byte(), ByVal parameters As VerifyParameters, ByVal folder As String) As CryptoSignedObject(Of Byte())
            ' Providers that do not implement ICryptoProviderBinary are skipped.
            For Each provider In getProvidersFromDirectory(folder).Values.OfType(Of ICryptoProviderBinary)()
                Try
                    ' The first provider that verifies wins; a SignatureValidationException moves
                    ' on to the next provider, while any other exception leaves this method.
                    Return provider.VerifySignature(content, parameters)
                Catch ex As SignatureValidationException
                End Try
            Next
            ' Reached when every binary provider rejected the content, for example XML that no
            ' PKCS#7 decoder accepts and that no XML provider verifies.
            Throw New SignatureValidationException("No provider verifies the signature.")
        End Function
    End Class

End Namespace
