Imports System

Namespace UI

    ''' <summary>
    ''' Methods used to compare the client signed content and the content rendered by the server.
    ''' </summary>
    Public Enum DataComparaisonMethodes
        ''' <summary>
        ''' The content signed by the client will be compared to the content rendered on the server on the FIRST load(before any callback or postback).
        ''' </summary>
        <System.ComponentModel.Description("The content signed by the client will be compared to the content rendered on the server on the FIRST load(before any callback or postback).")> _
        [Static] = 0

        ''' <summary>
        ''' The content signed by the client will be compared to the content rendered on the server on the LAST load. Usefull for signing content that contains user inputs.
        ''' </summary>
        <System.ComponentModel.Description("The content signed by the client will be compared to the content rendered on the server on the LAST load. Usefull for signing content that contains user inputs. ")> _
        Dynamic = 1
    End Enum

End Namespace
