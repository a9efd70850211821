' Declares a COM-visible partial class implementing ISAFObject that holds a connection, data and
' parent objects, and error text; string comparisons here ignore case.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(ISAFObject))>
<ProgId("EPPerson_NET.EPPerson")>
<ComVisible(True)>
Partial Public Class EPPerson
	Implements ISAFObject
	
	Private mSAFConnect As ISAFConnect
	Private mData As ISAFObject
	Private mParent As ISAFObject
	''' <summary>
	''' Starts as an empty string rather than Nothing.
	''' </summary>
	Private mErrorDescription As String = ""
	
End Class
