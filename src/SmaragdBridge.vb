' Wraps a native host object, held as the interface pointer in Handle, for managed code: each
' member turns strings into BSTRs, calls a function exported by the host executable, frees the
' BSTRs and converts the result back. OnCreate must run first, because it binds the bridge to its
' host pointer and to the Factory passed in with it, creates the managed object the bridge serves,
' and runs that object's creation method. The Factory is state shared by every bridge bound to it:
' it caches method delegates for CallByName and the last string per slot index for StringByIndex.
' Whenever the host returns a pointer to another object, the code wraps it as a SmaragdBridge and
' returns that bridge's managed object, so callers see managed objects and not raw pointers.
' Errors raised by ErrorMessage travel as ErrorMessageException; CallByName turns them into host
' messages and Validate rethrows them.
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices


''' <summary>
''' COM-visible through the ComClass attribute and the three GUID constants declared below. Call
''' OnCreate before any member that uses Handle or ComFactory.
''' </summary>
<ComClass(SmaragdBridge.ClassId, SmaragdBridge.InterfaceId, SmaragdBridge.EventsId)> Public Class SmaragdBridge
    ''' <summary>
    ''' Factory unwrapped in OnCreate. It holds the method table, the delegate cache, the string
    ''' cache, the session and the init flags used by CallByName, StringByIndex and Session. It
    ''' stays Nothing until OnCreate gets past a non-zero myrds.
    ''' </summary>
    Friend ComFactory As Factory
    ''' <summary>
    ''' Host interface pointer passed as the first argument to nearly every native call. It stays
    ''' zero when OnCreate returns early because the factory is not initialized.
    ''' </summary>
    Friend Handle As IntPtr
    ''' <summary>
    ''' The managed object this bridge serves, created by the factory in OnCreate. Every method that
    ''' turns a host pointer into an object returns this field of the wrapping bridge.
    ''' </summary>
    Friend S10Netobject As Any

#Region "Import"
    ''' <summary>
    ''' Every import in this region uses the same attributes: exact entry names, ANSI charset and
    ''' SetLastError. No string crosses as a VB string. The wrappers pass BSTR pointers they
    ''' allocate with Marshal.StringToBSTR and free after the call, and string results come back as
    ''' BSTR pointers read with PtrToStringBSTR.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10actionparameter(ByVal rds As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' StringByIndex treats a result of 0 as empty, a result of 1 as an order to answer from its
    ''' cache, and anything else as a BSTR.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10getstringbyindex(ByVal rds As IntPtr, ByVal index As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Variant that passes no string at all; the StringByIndex setter uses it for an empty value.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10setstringbyindex0(ByVal rds As IntPtr, ByVal index As Integer) As Integer
    End Function
    ''' <summary>
    ''' Variant that passes no string. The StringByIndex setter calls it when the new value equals
    ''' the cached previous string for that index, which saves a BSTR allocation.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10setstringbyindex1(ByVal rds As IntPtr, ByVal index As Integer) As Integer
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10setstringbyindex(ByVal rds As IntPtr, ByVal index As Integer, ByVal b As IntPtr) As Integer
    End Function


    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10getintegerbyindex(ByVal rds As IntPtr, ByVal index As Integer) As Integer
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10setintegerbyindex(ByVal rds As IntPtr, ByVal index As Integer, ByVal i As Integer) As Integer
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10getdecimalbyindex(ByVal rds As IntPtr, ByVal index As Integer) As Decimal
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10setdecimalbyindex(ByVal rds As IntPtr, ByVal index As Integer, ByVal i As Decimal) As Integer
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10getdoublebyindex(ByVal rds As IntPtr, ByVal index As Integer) As Double
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10setdoublebyindex(ByVal rds As IntPtr, ByVal index As Integer, ByVal i As Double) As Integer
    End Function

    ''' <summary>
    ''' Dates cross the boundary as OLE Automation doubles, and DateByIndex converts them in both
    ''' directions.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10getdatebyindex(ByVal rds As IntPtr, ByVal index As Integer) As Double
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10setdatebyindex(ByVal rds As IntPtr, ByVal index As Integer, ByVal i As Double) As Integer
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10getbooleanbyindex(ByVal rds As IntPtr, ByVal index As Integer) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10setbooleanbyindex(ByVal rds As IntPtr, ByVal index As Integer, ByVal i As Boolean) As Integer
    End Function

    ''' <summary>
    ''' Returns the interface pointer of another object's bridge, or 0; ObjectByIndex wraps it.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10getobjectbyindex(ByVal rds As IntPtr, ByVal index As Integer) As IntPtr
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10setobjectbyindex(ByVal rds As IntPtr, ByVal index As Integer, ByVal p As IntPtr) As Integer
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10getfolderbyindex(ByVal rds As IntPtr, ByVal index As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Takes no object handle. It creates a host object from a BSTR name and returns its bridge
    ''' pointer, or 0.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10create(ByVal name As IntPtr) As IntPtr
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10release(ByVal rds As IntPtr) As Integer
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10addref(ByVal rds As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Takes no object handle.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10runtime() As Double
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10validate(ByVal rds As IntPtr, ByVal deep As Boolean, ByVal changed As Boolean) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10errormessageint(ByVal rds As IntPtr, ByVal text As IntPtr, explanation As IntPtr) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10infomessageint(ByVal rds As IntPtr, ByVal text As IntPtr, explanation As IntPtr) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10log(ByVal rds As IntPtr, ByVal text As IntPtr) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10indexbyname(ByVal rds As IntPtr, ByVal name As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Returns a pointer to a small record, or 0 when the name has no slot. SlotByName reads the
    ''' record as an interface pointer at offset 0 and an Int32 index at offset 4.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10slotbyname(ByVal rds As IntPtr,
                                      ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10popup(ByVal rds As IntPtr, ByVal name As IntPtr, ByVal optionstring As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The native order is name, options, title, colour, width, height, inline. Dialog rearranges
    ''' its own optional arguments into this order.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10dialog(ByVal rds As IntPtr, ByVal name As IntPtr, ByVal optionstring As IntPtr,
                                           ByVal title As IntPtr,
                                           ByVal titlebgcolor As Integer,
                                           ByVal width As Integer, ByVal height As Integer, ByVal inline As Boolean) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10exitdialog(ByVal rds As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Takes no object handle: the host picks the slot from the level difference alone. The result
    ''' has the same record layout as the one from S10slotbyname.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10feedbackslot(ByVal leveldiff As Integer) As IntPtr
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10setfeedbackslot(ByVal rds As IntPtr, ByVal attrno As Integer, ByVal leveldiff As Integer) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10syserrordescription(ByVal rds As IntPtr) As IntPtr
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10sqlrowsaffected(ByVal rds As IntPtr) As Integer
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
      Private Shared Function S10nextscreen(ByVal rds As IntPtr, ByVal name As IntPtr, ByVal tabid As IntPtr) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10parent(ByVal rds As IntPtr) As IntPtr
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10mainapplication(ByVal rds As IntPtr) As IntPtr
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
             Private Shared Function S10clear(ByVal rds As IntPtr) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
             Private Shared Function S10dbcommand(ByVal rds As IntPtr) As IntPtr
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10classrep(ByVal rds As IntPtr, ByVal name As IntPtr) As IntPtr
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10openwindow(ByVal rds As IntPtr, ByVal url As IntPtr, ByVal name As IntPtr, ByVal options As IntPtr) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
     Private Shared Function S10startscreen(ByVal rds As IntPtr, ByVal name As IntPtr, ByVal tabid As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Takes nine parameter BSTRs. The wrappers pass 0 for each parameter that was Nothing.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
     Private Shared Function S10infomessage(ByVal rds As IntPtr, ByVal msgid As IntPtr,
                                            ByVal par1 As IntPtr,
                                            ByVal par2 As IntPtr,
                                            ByVal par3 As IntPtr,
                                            ByVal par4 As IntPtr,
                                            ByVal par5 As IntPtr,
                                            ByVal par6 As IntPtr,
                                            ByVal par7 As IntPtr,
                                            ByVal par8 As IntPtr,
                                            ByVal par9 As IntPtr) As Boolean

    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
     Private Shared Function S10messagetext(ByVal rds As IntPtr, ByVal msgid As IntPtr,
                                            ByVal par1 As IntPtr,
                                            ByVal par2 As IntPtr,
                                            ByVal par3 As IntPtr,
                                            ByVal par4 As IntPtr,
                                            ByVal par5 As IntPtr,
                                            ByVal par6 As IntPtr,
                                            ByVal par7 As IntPtr,
                                            ByVal par8 As IntPtr,
                                            ByVal par9 As IntPtr) As IntPtr

    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
     Private Shared Function S10messageexplanation(ByVal rds As IntPtr, ByVal msgid As IntPtr,
                                            ByVal par1 As IntPtr,
                                            ByVal par2 As IntPtr,
                                            ByVal par3 As IntPtr,
                                            ByVal par4 As IntPtr,
                                            ByVal par5 As IntPtr,
                                            ByVal par6 As IntPtr,
                                            ByVal par7 As IntPtr,
                                            ByVal par8 As IntPtr,
                                            ByVal par9 As IntPtr) As IntPtr

    End Function

    ''' <summary>
    ''' HTML form of a message text; MessageText, MessageTextHTML and, through MessageTextHTML,
    ''' ErrorMessage all call this entry.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10messagetextHTML(ByVal rds As IntPtr, ByVal msgid As IntPtr,
                                            ByVal par1 As IntPtr,
                                            ByVal par2 As IntPtr,
                                            ByVal par3 As IntPtr,
                                            ByVal par4 As IntPtr,
                                            ByVal par5 As IntPtr,
                                            ByVal par6 As IntPtr,
                                            ByVal par7 As IntPtr,
                                            ByVal par8 As IntPtr,
                                            ByVal par9 As IntPtr) As IntPtr

    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
   Private Shared Function S10messageexplanationHTML(ByVal rds As IntPtr, ByVal msgid As IntPtr,
                                          ByVal par1 As IntPtr,
                                          ByVal par2 As IntPtr,
                                          ByVal par3 As IntPtr,
                                          ByVal par4 As IntPtr,
                                          ByVal par5 As IntPtr,
                                          ByVal par6 As IntPtr,
                                          ByVal par7 As IntPtr,
                                          ByVal par8 As IntPtr,
                                          ByVal par9 As IntPtr) As IntPtr

    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10uploadfilename(ByVal rds As IntPtr, ByVal name As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Returns 0 or a BSTR, and LockObject decides its result from which of the two comes back.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10lockobject(ByVal rds As IntPtr) As IntPtr
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function S10unlockobject(ByVal rds As IntPtr) As Boolean
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10copy(ByVal rds As IntPtr, ByVal rds2 As IntPtr) As Integer
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10deepcopy(ByVal rds As IntPtr, ByVal rds2 As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' folderrds and folderattrno are both 0 when Delta receives no folder.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10delta(ByVal rds As IntPtr, ByVal rds2 As IntPtr,
                                          ByVal folderrds As IntPtr,
                                          ByVal folderattrno As Integer) As Integer
    End Function

    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10classname(ByVal rds As IntPtr) As IntPtr
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10identification(ByVal rds As IntPtr) As IntPtr
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function S10totalobjectcount(ByVal rds As IntPtr) As Integer
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
           Private Shared Function S10rfc_execute(ByVal rds As IntPtr, ByVal logonuser As Boolean) As IntPtr
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_commit(ByVal rds As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_rollback(ByVal rds As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_read(ByVal rds As IntPtr, ByVal cache As Boolean) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_insert(ByVal rds As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_update(ByVal rds As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_delete(ByVal rds As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_command(ByVal rds As IntPtr, ByVal command As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_select(ByVal rds As IntPtr, ByVal command As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_insync(ByVal rds As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_setinsync(ByVal rds As IntPtr, ByVal b As Boolean) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10db_tablename(ByVal rds As IntPtr) As IntPtr
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10rfc_db_read(ByVal rds As IntPtr, ByVal cache As Boolean, ByVal deferred As Boolean, ByVal id As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10rfc_db_select(ByVal rds As IntPtr, ByVal command As IntPtr, ByVal deferred As Boolean, ByVal id As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Here type comes before name, but RfcRequest takes name before type, so the wrapper swaps
    ''' them.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10rfc_request(ByVal rds As IntPtr, ByVal [type] As IntPtr, ByVal name As IntPtr, ByVal inrds As IntPtr, ByVal intattrno As Integer, ByVal outrds As IntPtr, ByVal outattrno As Integer, ByVal deferred As Boolean, ByVal id As IntPtr) As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10rfc_resolve(ByVal rds As IntPtr, ByVal folderrds As IntPtr, ByVal folderattrno As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Takes no object handle.
    ''' </summary>
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10rfclogoff() As Boolean
    End Function
    <DllImport("smaragdwork.exe", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
         Private Shared Function S10select_all_cells(ByVal rds As IntPtr, ByVal sel As Boolean) As Boolean
    End Function
#End Region
    ' *** Class IDs for COM ***
    Public Const ClassId As String = "5ef75b5c-71d0-416a-858f-01fd4a847a3e"
    ''' <summary>
    ''' Together with ClassId and EventsId, these are the GUIDs named in the ComClass attribute;
    ''' changing any of them changes the COM identity of the class.
    ''' </summary>
    Public Const InterfaceId As String = "65062276-854b-4056-b185-df74453234b0"
    Public Const EventsId As String = "ef1a0c04-5437-4448-9791-482ae541895e"
    ''' <summary>
    ''' ErrorMessage sets this just before it throws, and each CallByName clears it at the start.
    ''' Validate rethrows it when native validation fails, so the last ErrorMessage raised since the
    ''' current CallByName began reaches the managed caller.
    ''' </summary>
    Friend CurrErrorMessageException As ErrorMessageException = Nothing

    ''' <summary>
    ''' Binds this bridge to its host object and creates the managed object it serves. A zero myrds
    ''' only clears S10Netobject. Otherwise the factory is unwrapped. If the factory reports itself
    ''' not initialized, the method returns before Handle is set and the bridge stays unbound.
    ''' Otherwise Handle is stored and the factory's m_oncreate method is invoked on the new managed
    ''' object, with this bridge as its only argument.
    ''' </summary>
    Public Sub OnCreate(ByVal myrds As IntPtr, ByVal myfactory As IntPtr)
        If myrds = 0 Then
            S10Netobject = Nothing
        Else
            ' GetTypedObjectForIUnknown gives a managed wrapper of the factory pointer, typed as
            ' Factory.
            ComFactory = Marshal.GetTypedObjectForIUnknown(myfactory, GetType(Global.S10Net.Factory))
            If Not ComFactory.initialized Then
                Return
            End If
            Handle = myrds
            ' The object is kept in an untyped variable so the calls below on it are late-bound.
            Dim n As Object = ComFactory.netcreate
            S10Netobject = n
            Dim p() As Object = {Me}
            ComFactory.m_oncreate.Invoke(S10Netobject, p)
            ' One-time setup per factory. The flag is set before the calls, so if
            ' Initialize_slotindex or setmys10session throws, the empty Catch swallows the
            ' exception and the setup is not retried for later bridges of the same factory.
            If Not ComFactory.slotindex_initialized Then
                Try
                    ComFactory.slotindex_initialized = True
                    n.Initialize_slotindex()
                    ' Hands the factory's session to the managed object through its Any interface.
                    CType(n, Any).setmys10session(ComFactory.session)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the session stored on the factory, so every bridge sharing that factory sees the
    ''' same session.
    ''' </summary>
    Public Function Session() As session
        Return ComFactory.session
    End Function

    ''' <summary>
    ''' Invokes a parameterless method on the managed object by its 1-based method number, and looks
    ''' the number up from methodname when netno is negative. It returns the number used, which a
    ''' caller can pass on the next call to skip the name lookup. A non-positive number invokes
    ''' nothing and the function ends with its default result 0. Exceptions from the invoked method
    ''' do not propagate; each catch path returns netno.
    ''' </summary>
    Public Function CallByName(ByVal methodname As String, netno As Integer) As Integer
        Try
            ' Cleared so that Validate only rethrows errors raised during this call.
            CurrErrorMessageException = Nothing
            ' Example: CallByName("Save", -1), with methodindex answering 3, uses entry 2 of
            ' mobject, mdelegate and m, and returns 3.
            If (netno < 0) Then netno = ComFactory.methodindex(methodname)
            If (netno > 0) Then
                ' The delegate cache holds one entry per method and is shared by every bridge on
                ' the factory. When the cached delegate is bound to a different managed object it
                ' is rebuilt for this one, so calls that alternate between two objects rebuild it
                ' every time.
                If Not ComFactory.mobject(netno - 1) Is S10Netobject Then
                    ComFactory.mobject(netno - 1) = S10Netobject
                    ' Binds method m(netno - 1) to S10Netobject as a Factory.func0. The final True
                    ' makes a binding failure throw, and that exception lands in the general catch
                    ' below.
                    ComFactory.mdelegate(netno - 1) =
          System.Delegate.CreateDelegate(GetType(Global.S10Net.Factory.func0), S10Netobject, ComFactory.m(netno - 1), True)
                End If
                ComFactory.mdelegate(netno - 1).Invoke()
                Return netno
            End If
        Catch em As Global.S10Net.ErrorMessageException
            ' An ErrorMessageException, such as the one ErrorMessage throws, is sent to the host
            ' as an error message with its prepared text and explanation.
            ErrorMessageInt(em.msgtext, em.msgexplanation)
            Return netno
        Catch se As System.Exception
            ' When an inner exception exists, its text comes first, followed by three spaces and
            ' the outer exception's text.
            Dim se2 As String = se.ToString
            If Not se.InnerException Is Nothing Then
                se2 = se.InnerException.ToString & "   " & se.ToString
            End If
            ' The rollback runs before the message and the log entries, so database work done by
            ' the failed method is undone before anything is reported.
            DatabaseRollback()
            InfoMessageInt("Runtime exception in method: " & ComFactory.netclass & "." & methodname, se2)
            ' The heading and the full detail text are logged as two separate events.
            LogEvent("Runtime exception in method: " & ComFactory.netclass & "." & methodname)
            LogEvent(se2)
            Return netno
        End Try
    End Function

    ''' <summary>
    ''' Reads and writes a string slot through ComFactory.prevstring, a cache keyed by slot index.
    ''' The cache lives on the factory, so every bridge bound to that factory shares it.
    ''' </summary>
    Property StringByIndex(ByVal index As Integer) As String
        Get
            Dim a As IntPtr = S10getstringbyindex(Handle, index)
            ' 0 from the host means an empty string. 1 is answered from the cache without
            ' marshaling any text.
            If a = 0 Then Return ""
            If a = 1 Then Return ComFactory.prevstring(index)
            ' Any other pointer is a BSTR. It is converted and cached, so a later result of 1
            ' returns this same text.
            ComFactory.prevstring(index) = Marshal.PtrToStringBSTR(a)
            Return ComFactory.prevstring(index)
        End Get
        Set(ByVal value As String)

            ' Example: setting "ABC" twice in a row marshals and caches "ABC" on the first call.
            ' On the second call the value equals the cache, so only the index is sent, through
            ' S10setstringbyindex1. Setting "" never touches the cache.
            If value = "" Then
                S10setstringbyindex0(Handle, index)
            ElseIf Not ComFactory.prevstring(index) Is Nothing And value = ComFactory.prevstring(index) Then
                S10setstringbyindex1(Handle, index)
            Else
                ' The cache is updated before the native call and the native result is not
                ' checked. The BSTR is freed right after the call.
                ComFactory.prevstring(index) = value
                Dim b As IntPtr = Marshal.StringToBSTR(value)
                S10setstringbyindex(Handle, index, b)
                Marshal.FreeBSTR(b)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain pass-through to the host. The Integer returned by the native setter is discarded, as
    ''' it is in the other typed setters below.
    ''' </summary>
    Property IntegerByIndex(ByVal index As Integer) As Integer
        Get
            Return S10getintegerbyindex(Handle, index)
        End Get
        Set(ByVal value As Integer)
            S10setintegerbyindex(Handle, index, value)
        End Set
    End Property

    Property DecimalByIndex(ByVal index As Integer) As Decimal
        Get
            Return S10getdecimalbyindex(Handle, index)
        End Get
        Set(ByVal value As Decimal)
            S10setdecimalbyindex(Handle, index, value)
        End Set
    End Property

    Property DoubleByIndex(ByVal index As Integer) As Double
        Get
            Return S10getdoublebyindex(Handle, index)
        End Get
        Set(ByVal value As Double)
            S10setdoublebyindex(Handle, index, value)
        End Set
    End Property

    ''' <summary>
    ''' The host keeps dates as OLE Automation doubles: the integer part counts days and the
    ''' fraction is the time of day. A value ending in .5 therefore reads back as noon of its day,
    ''' and ToOADate converts the other way.
    ''' </summary>
    Property DateByIndex(ByVal index As Integer) As Date
        Get
            Return Date.FromOADate(S10getdatebyindex(Handle, index))
        End Get
        Set(ByVal value As Date)
            S10setdatebyindex(Handle, index, value.ToOADate)
        End Set
    End Property

    Property BooleanByIndex(ByVal index As Integer) As Boolean
        Get
            Return S10getbooleanbyindex(Handle, index)
        End Get
        Set(ByVal value As Boolean)
            S10setbooleanbyindex(Handle, index, value)
        End Set
    End Property

    ''' <summary>
    ''' Turns the host object held at index into its managed object: the returned interface pointer
    ''' is wrapped as a SmaragdBridge and its S10Netobject is returned, and 0 gives Nothing. The
    ''' setter passes the handle of the value's own bridge, reached through value.ComObject.
    ''' </summary>
    Property ObjectByIndex(ByVal index As Integer) As Any
        Get
            Dim a As IntPtr = S10getobjectbyindex(Handle, index)
            If a = 0 Then Return Nothing
            Dim ic As SmaragdBridge = Marshal.GetTypedObjectForIUnknown(a, GetType(Global.S10Net.SmaragdBridge))
            Return ic.S10Netobject
        End Get
        Set(ByVal value As Any)
            S10setobjectbyindex(Handle, index, value.ComObject.Handle)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the host folder at index, typed as Folder, or Nothing when the host
    ''' returns 0.
    ''' </summary>
    Property FolderByIndex(ByVal index As Integer) As Folder
        Get
            Dim a As IntPtr = S10getfolderbyindex(Handle, index)
            If a = 0 Then Return Nothing
            Return Marshal.GetTypedObjectForIUnknown(a, GetType(Global.S10Net.Folder))
        End Get
        Set(ByVal g As Folder)
            ' The setter works on the folder already held at index. If the host returns none it
            ' does nothing; otherwise that folder is cleared first.
            Dim a As IntPtr = S10getfolderbyindex(Handle, index)
            If a = 0 Then Return
            Dim t As Folder = Marshal.GetTypedObjectForIUnknown(a, GetType(Global.S10Net.Folder))
            t.Clear()
            For ct As Integer = 1 To g.Count
            Next ct
        End Set
    End Property

    ''' <summary>
    ''' Creates a host object from name and returns the managed object of its bridge, or Nothing
    ''' when the host returns 0. The name BSTR is freed before the result is checked.
    ''' </summary>
    Function Create(ByVal name As String) As Any
        Dim bs As IntPtr = Marshal.StringToBSTR(name)
        Dim rds As IntPtr = S10create(bs)
        Marshal.FreeBSTR(bs)
        If rds = 0 Then Return Nothing
        Dim ic As SmaragdBridge = Marshal.GetTypedObjectForIUnknown(rds, GetType(Global.S10Net.SmaragdBridge))
        Return ic.S10Netobject
    End Function

    Function ActionParameter() As String
        Dim a As IntPtr = S10actionparameter(Handle)
        Return Marshal.PtrToStringBSTR(a)
    End Function

    ''' <summary>
    ''' withcache is passed straight to the host and defaults to True.
    ''' </summary>
    Function DatabaseRead(Optional ByVal withcache As Boolean = True) As Boolean
        Return S10db_read(Handle, withcache)
    End Function
    Function DatabaseInsert() As Boolean
        Return S10db_insert(Handle)
    End Function
    Function DatabaseUpdate() As Boolean
        Return S10db_update(Handle)
    End Function
    Function DatabaseDelete() As Boolean
        Return S10db_delete(Handle)
    End Function
    ''' <summary>
    ''' InSync and SetInSync read and write the host's in-sync flag for this object, and each
    ''' returns the host's Boolean.
    ''' </summary>
    Function InSync() As Boolean
        Return S10db_insync(Handle)
    End Function
    Function SetInSync(ByVal b As Boolean) As Boolean
        Return S10db_setinsync(Handle, b)
    End Function
    ''' <summary>
    ''' The command text exists as a BSTR only for the length of the call; the result is the host's
    ''' Boolean.
    ''' </summary>
    Function DatabaseCommand(command As String) As Boolean
        Dim a As IntPtr = Marshal.StringToBSTR(command)
        Dim res As Boolean = S10db_command(Handle, a)
        Marshal.FreeBSTR(a)
        Return res
    End Function
    Function DatabaseSelect(command As String) As Boolean
        Dim a As IntPtr = Marshal.StringToBSTR(command)
        Dim res As Boolean = S10db_select(Handle, a)
        Marshal.FreeBSTR(a)
        Return res
    End Function
    Function Runtime() As Double
        Return S10runtime()
    End Function
    ''' <summary>
    ''' Runs host validation with the deep and changed flags. If it fails and an
    ''' ErrorMessageException was recorded since the current CallByName began, that exception is
    ''' thrown instead of returning False. A successful validation never throws.
    ''' </summary>
    Function Validate(Optional ByVal deep As Boolean = False, Optional ByVal changed As Boolean = False) As Boolean
        Dim res As Boolean = S10validate(Handle, deep, changed)
        If Not res Then
            If Not CurrErrorMessageException Is Nothing Then
                Throw CurrErrorMessageException
            End If
        End If
        Return res

    End Function
    ''' <summary>
    ''' Passes text and explanation to the host as an error message. Both BSTRs are freed right
    ''' after the call, so the host sees them only while the call runs.
    ''' </summary>
    Function ErrorMessageInt(ByVal text As String, Optional ByVal explanation As String = "") As Boolean
        Dim bs As IntPtr = Marshal.StringToBSTR(text)
        Dim bse As IntPtr = Marshal.StringToBSTR(explanation)
        Dim p As Boolean = S10errormessageint(Handle, bs, bse)
        Marshal.FreeBSTR(bs)
        Marshal.FreeBSTR(bse)
        Return p
    End Function
    ''' <summary>
    ''' Same marshaling as ErrorMessageInt, for an info message; CallByName uses it to report
    ''' unexpected exceptions.
    ''' </summary>
    Function InfoMessageInt(ByVal text As String, Optional ByVal explanation As String = "") As Boolean
        Dim bs As IntPtr = Marshal.StringToBSTR(text)
        Dim bse As IntPtr = Marshal.StringToBSTR(explanation)
        Dim p As Boolean = S10infomessageint(Handle, bs, bse)
        Marshal.FreeBSTR(bs)
        Marshal.FreeBSTR(bse)
        Return p
    End Function

    ''' <summary>
    ''' Sends one text to the host's log through S10log. CallByName calls it twice for each
    ''' unexpected exception.
    ''' </summary>
    Function LogEvent(ByVal text As String) As Boolean
        Dim bs As IntPtr = Marshal.StringToBSTR(text)
        Dim p As Boolean = S10log(Handle, bs)
        Marshal.FreeBSTR(bs)
        Return p
    End Function

    ''' <summary>
    ''' Opens the named popup with options and returns its text, or "" when the host returns 0. Both
    ''' BSTRs are freed before the result is read.
    ''' </summary>
    Function Popup(ByVal name As String, Optional ByVal options As String = "") As String
        Dim bsv As IntPtr = Marshal.StringToBSTR(name)
        Dim bstr As IntPtr = Marshal.StringToBSTR(options)
        Dim a As IntPtr = S10popup(Handle, bsv, bstr)
        Marshal.FreeBSTR(bsv)
        Marshal.FreeBSTR(bstr)
        If a = 0 Then Return ""
        Return Marshal.PtrToStringBSTR(a)
    End Function

    ''' <summary>
    ''' Width, height and title colour default to -1 and are passed to the host unchanged. The
    ''' arguments are rearranged into the native order of title, colour, width and height, and all
    ''' three BSTRs are freed after the call.
    ''' </summary>
    Function Dialog(ByVal name As String,
                    Optional ByVal options As String = "",
                    Optional ByVal width As Integer = -1,
                    Optional ByVal height As Integer = -1,
                    Optional ByVal title As String = "",
                    Optional ByVal titlebgcolor As Integer = -1,
                    Optional ByVal inlinemode As Boolean = False) As Boolean
        Dim bsv As IntPtr = Marshal.StringToBSTR(name)
        Dim bstr As IntPtr = Marshal.StringToBSTR(options)
        Dim bstitle As IntPtr = Marshal.StringToBSTR(title)
        Dim a As Boolean = S10dialog(Handle, bsv, bstr, bstitle, titlebgcolor, width, height, inlinemode)
        Marshal.FreeBSTR(bsv)
        Marshal.FreeBSTR(bstr)
        Marshal.FreeBSTR(bstitle)
        Return a
    End Function

    ''' <summary>
    ''' When a value is given, it is first written through SetUserInput into the feedback slot one
    ''' level up, FeedbackSlot(1), and then the host is asked to close the dialog. Without a value,
    ''' or when there is no such slot, the method only closes the dialog.
    ''' </summary>
    Function ExitDialog(Optional ByVal val As Object = Nothing) As Boolean
        If Not val Is Nothing Then
            Dim s As Slot = FeedbackSlot(1)
            If Not s Is Nothing Then
                s.SetUserInput(val)
            End If
        End If
        Return S10exitdialog(Handle)
    End Function

    ''' <summary>
    ''' Asks the host for the feedback slot leveldiff levels away, 0 by default. The returned record
    ''' holds the owning object's interface pointer at offset 0 and the Int32 index at offset 4.
    ''' Both go into a new Slot whose slot_ic is the bridge of that owner, which need not be this
    ''' bridge. It returns Nothing when the host returns 0.
    ''' </summary>
    Function FeedbackSlot(Optional ByVal leveldiff As Integer = 0) As Slot
        Dim a As IntPtr = S10feedbackslot(leveldiff)
        If a = 0 Then Return Nothing
        Dim a1 As IntPtr = System.Runtime.InteropServices.Marshal.ReadIntPtr(a, 0)
        Dim index As Integer = System.Runtime.InteropServices.Marshal.ReadInt32(a, 4)
        Dim s As New Slot
        s.slot_ic = Marshal.GetTypedObjectForIUnknown(a1, GetType(Global.S10Net.SmaragdBridge))
        s.slot_index = index
        Return s
    End Function

    ''' <summary>
    ''' Passes the handle of the slot's own bridge and its index, not this bridge's handle, so the
    ''' slot may belong to any object.
    ''' </summary>
    Function SetFeedbackSlot(ByVal s As Slot, Optional ByVal leveldiff As Integer = 0) As Boolean
        Return S10setfeedbackslot(s.slot_ic.Handle, s.slot_index, leveldiff)
    End Function

    Function SysErrorDescription() As String
        Dim a As IntPtr = S10syserrordescription(Handle)
        Return Marshal.PtrToStringBSTR(a)
    End Function

    Function SqlRowsAffected() As Integer
        Return S10sqlrowsaffected(Handle)
    End Function

    ''' <summary>
    ''' Switches to the named screen. tabid defaults to "" and is still allocated and sent as a
    ''' BSTR, like name.
    ''' </summary>
    Function NextScreen(ByVal name As String, Optional ByVal tabid As String = "") As Boolean
        Dim a As IntPtr = Marshal.StringToBSTR(name)
        Dim tabida As IntPtr = Marshal.StringToBSTR(tabid)
        Dim res As Boolean = S10nextscreen(Handle, a, tabida)
        Marshal.FreeBSTR(a)
        Marshal.FreeBSTR(tabida)
        Return res
    End Function

    ''' <summary>
    ''' ParentApplication and MainApplication wrap the pointer the host returns as a bridge and
    ''' return its managed object, or Nothing for 0.
    ''' </summary>
    Function ParentApplication() As Any
        Dim a As IntPtr = S10parent(Handle)
        If a = 0 Then Return Nothing
        Dim ic As SmaragdBridge = Marshal.GetTypedObjectForIUnknown(a, GetType(Global.S10Net.SmaragdBridge))
        Return ic.S10Netobject
    End Function

    Function MainApplication() As Any
        Dim a As IntPtr = S10mainapplication(Handle)
        If a = 0 Then Return Nothing
        Dim ic As SmaragdBridge = Marshal.GetTypedObjectForIUnknown(a, GetType(Global.S10Net.SmaragdBridge))
        Return ic.S10Netobject
    End Function

    ''' <summary>
    ''' Asks the host to clear this object and returns the host's Boolean.
    ''' </summary>
    Function Clear() As Boolean
        Return S10clear(Handle)
    End Function

    ''' <summary>
    ''' Converts the BSTR the host returns for this object's database command.
    ''' </summary>
    Function SysDatabaseCommand() As String
        Dim a As IntPtr = S10dbcommand(Handle)
        Return Marshal.PtrToStringBSTR(a)
    End Function

    ''' <summary>
    ''' name defaults to "" and is sent as it is. The result is wrapped the same way as in Create,
    ''' and 0 gives Nothing.
    ''' </summary>
    Function ClassRep(Optional ByVal name As String = "") As Any
        Dim bs As IntPtr = Marshal.StringToBSTR(name)
        Dim rds As IntPtr = S10classrep(Handle, bs)
        Marshal.FreeBSTR(bs)
        If rds = 0 Then Return Nothing
        Dim ic As SmaragdBridge = Marshal.GetTypedObjectForIUnknown(rds, GetType(Global.S10Net.SmaragdBridge))
        Return ic.S10Netobject
    End Function

    ''' <summary>
    ''' Passes url, name and options to the host's window opener; all three BSTRs are freed after
    ''' the call.
    ''' </summary>
    Function OpenWindow(ByVal url As String, Optional ByVal name As String = "", Optional ByVal options As String = "") As Boolean
        Dim bs As IntPtr = Marshal.StringToBSTR(url)
        Dim bsname As IntPtr = Marshal.StringToBSTR(name)
        Dim options0 As IntPtr = Marshal.StringToBSTR(options)

        Dim p As Boolean = S10openwindow(Handle, bs, bsname, options0)
        Marshal.FreeBSTR(bs)
        Marshal.FreeBSTR(bsname)
        Marshal.FreeBSTR(options0)
        Return p

    End Function

    ''' <summary>
    ''' Starts the named screen and returns the managed object of the returned bridge, or Nothing
    ''' for 0. NextScreen returns only a flag; this returns an object.
    ''' </summary>
    Function StartScreen(ByVal name As String, Optional ByVal tabid As String = "") As Any
        Dim bs As IntPtr = Marshal.StringToBSTR(name)
        Dim bst As IntPtr = Marshal.StringToBSTR(tabid)
        Dim rds As IntPtr = S10startscreen(Handle, bs, bst)
        Marshal.FreeBSTR(bs)
        Marshal.FreeBSTR(bst)
        If rds = 0 Then Return Nothing
        Dim ic As SmaragdBridge = Marshal.GetTypedObjectForIUnknown(rds, GetType(Global.S10Net.SmaragdBridge))
        Return ic.S10Netobject
    End Function

    ''' <summary>
    ''' Returns the Integer that the host maps name to, after freeing the name BSTR.
    ''' </summary>
    Function IndexByName(ByVal name As String) As Integer
        Dim bsv As IntPtr = Marshal.StringToBSTR(name)
        Dim p As Integer = S10indexbyname(Handle, bsv)
        Marshal.FreeBSTR(bsv)
        Return p
    End Function

    ''' <summary>
    ''' Turns a message parameter into text, with Nothing giving "". A DateTime whose text ends in
    ''' 00:00:00 loses those eight characters, so in a culture that prints dd.MM.yyyy HH:mm:ss a
    ''' midnight value gives dd.MM.yyyy followed by a space. A 12-hour form such as 12:00:00 AM does
    ''' not match and keeps its time.
    ''' </summary>
    Private Function MyToString(ByVal p As System.Object) As String
        If p Is Nothing Then Return ""
        ' GetTypeCode gives DateTime only for Date values; other types, DateTimeOffset among them,
        ' fall to plain ToString.
        Select Case Type.GetTypeCode(p.GetType)
            Case TypeCode.DateTime
                ' Date value
                Dim ms As String = p.ToString()
                If ms.EndsWith("00:00:00") Then
                    ms = ms.Substring(0, ms.Length - 8)
                End If
                Return ms
            Case Else
                Return p.ToString()
        End Select

    End Function

    ''' <summary>
    ''' Shows message msgid with up to nine parameters converted by MyToString. A parameter left as
    ''' Nothing is sent as a null pointer, not as empty text, and is skipped when freeing. Every
    ''' BSTR allocated here is freed after the call.
    ''' </summary>
    Function InfoMessage(ByVal msgid As String,
                                      Optional ByVal par1 As System.Object = Nothing,
                                      Optional ByVal par2 As System.Object = Nothing,
                                      Optional ByVal par3 As System.Object = Nothing,
                                      Optional ByVal par4 As System.Object = Nothing,
                                      Optional ByVal par5 As System.Object = Nothing,
                                      Optional ByVal par6 As System.Object = Nothing,
                                      Optional ByVal par7 As System.Object = Nothing,
                                      Optional ByVal par8 As System.Object = Nothing,
                                      Optional ByVal par9 As System.Object = Nothing) As Boolean

        Dim a As IntPtr = Marshal.StringToBSTR(msgid)

        ' Convert parameters to BSTR
        Dim par1BSTR As IntPtr = 0
        Dim par2BSTR As IntPtr = 0
        Dim par3BSTR As IntPtr = 0
        Dim par4BSTR As IntPtr = 0
        Dim par5BSTR As IntPtr = 0
        Dim par6BSTR As IntPtr = 0
        Dim par7BSTR As IntPtr = 0
        Dim par8BSTR As IntPtr = 0
        Dim par9BSTR As IntPtr = 0

        ' Only non-Nothing parameters are converted, so an Integer 0 is not Nothing and is sent as
        ' "0".
        If Not par1 Is Nothing Then par1BSTR = Marshal.StringToBSTR(MyToString(par1))
        If Not par2 Is Nothing Then par2BSTR = Marshal.StringToBSTR(MyToString(par2))
        If Not par3 Is Nothing Then par3BSTR = Marshal.StringToBSTR(MyToString(par3))
        If Not par4 Is Nothing Then par4BSTR = Marshal.StringToBSTR(MyToString(par4))
        If Not par5 Is Nothing Then par5BSTR = Marshal.StringToBSTR(MyToString(par5))
        If Not par6 Is Nothing Then par6BSTR = Marshal.StringToBSTR(MyToString(par6))
        If Not par7 Is Nothing Then par7BSTR = Marshal.StringToBSTR(MyToString(par7))
        If Not par8 Is Nothing Then par8BSTR = Marshal.StringToBSTR(MyToString(par8))
        If Not par9 Is Nothing Then par9BSTR = Marshal.StringToBSTR(MyToString(par9))
        ' msgid and the parameter BSTRs stay allocated until the call returns.
        Dim p As Boolean = S10infomessage(Handle, a,
                                          par1BSTR, par2BSTR, par3BSTR, par4BSTR, par5BSTR, par6BSTR, par7BSTR, par8BSTR, par9BSTR)
        Marshal.FreeBSTR(a)

        ' Comparing an IntPtr with Nothing compares it with IntPtr.Zero, so only BSTRs that were
        ' allocated are freed.
        If par1BSTR <> Nothing Then Marshal.FreeBSTR(par1BSTR)
        If par2BSTR <> Nothing Then Marshal.FreeBSTR(par2BSTR)
        If par3BSTR <> Nothing Then Marshal.FreeBSTR(par3BSTR)
        If par4BSTR <> Nothing Then Marshal.FreeBSTR(par4BSTR)
        If par5BSTR <> Nothing Then Marshal.FreeBSTR(par5BSTR)
        If par6BSTR <> Nothing Then Marshal.FreeBSTR(par6BSTR)
        If par7BSTR <> Nothing Then Marshal.FreeBSTR(par7BSTR)
        If par8BSTR <> Nothing Then Marshal.FreeBSTR(par8BSTR)
        If par9BSTR <> Nothing Then Marshal.FreeBSTR(par9BSTR)
        Return p

    End Function

    ''' <summary>
    ''' Never returns normally. It builds text and explanation from the undecoded HTML entries,
    ''' unlike MessageText, stores the exception in CurrErrorMessageException for Validate, and
    ''' throws it. The exception's id is the managed object's myS10classname, a dot and msgid: msgid
    ''' "E1" on a class named Order gives "Order.E1".
    ''' </summary>
    Function ErrorMessage(ByVal msgid As String,
                                       Optional ByVal par1 As System.Object = Nothing,
                                       Optional ByVal par2 As System.Object = Nothing,
                                       Optional ByVal par3 As System.Object = Nothing,
                                       Optional ByVal par4 As System.Object = Nothing,
                                       Optional ByVal par5 As System.Object = Nothing,
                                       Optional ByVal par6 As System.Object = Nothing,
                                       Optional ByVal par7 As System.Object = Nothing,
                                       Optional ByVal par8 As System.Object = Nothing,
                                       Optional ByVal par9 As System.Object = Nothing) As Boolean

        Dim txt As String = MessageTextHTML(msgid, par1, par2, par3, par4, par5, par6, par7, par8, par9)
        Dim explanation As String = MessageExplanationHTML(msgid, par1, par2, par3, par4, par5, par6, par7, par8, par9)
        CurrErrorMessageException = New ErrorMessageException(Me.S10Netobject.myS10classname + "." + msgid, txt, explanation)
        Throw CurrErrorMessageException
    End Function

    ''' <summary>
    ''' Returns the message text for msgid with its parameters filled in. It calls the HTML entry
    ''' and then decodes HTML entities, so a host result of "a &amp;amp; b" comes back as "a &amp;
    ''' b".
    ''' </summary>
    Function MessageText(ByVal msgid As String,
                                       Optional ByVal par1 As System.Object = Nothing,
                                       Optional ByVal par2 As System.Object = Nothing,
                                       Optional ByVal par3 As System.Object = Nothing,
                                       Optional ByVal par4 As System.Object = Nothing,
                                       Optional ByVal par5 As System.Object = Nothing,
                                       Optional ByVal par6 As System.Object = Nothing,
                                       Optional ByVal par7 As System.Object = Nothing,
                                       Optional ByVal par8 As System.Object = Nothing,
                                       Optional ByVal par9 As System.Object = Nothing) As String
        Dim a As IntPtr = Marshal.StringToBSTR(msgid)

        ' Convert parameters to BSTR
        Dim par1BSTR As IntPtr = 0
        Dim par2BSTR As IntPtr = 0
        Dim par3BSTR As IntPtr = 0
        Dim par4BSTR As IntPtr = 0
        Dim par5BSTR As IntPtr = 0
        Dim par6BSTR As IntPtr = 0
        Dim par7BSTR As IntPtr = 0
        Dim par8BSTR As IntPtr = 0
        Dim par9BSTR As IntPtr = 0
        If Not par1 Is Nothing Then par1BSTR = Marshal.StringToBSTR(MyToString(par1))
        If Not par2 Is Nothing Then par2BSTR = Marshal.StringToBSTR(MyToString(par2))
        If Not par3 Is Nothing Then par3BSTR = Marshal.StringToBSTR(MyToString(par3))
        If Not par4 Is Nothing Then par4BSTR = Marshal.StringToBSTR(MyToString(par4))
        If Not par5 Is Nothing Then par5BSTR = Marshal.StringToBSTR(MyToString(par5))
        If Not par6 Is Nothing Then par6BSTR = Marshal.StringToBSTR(MyToString(par6))
        If Not par7 Is Nothing Then par7BSTR = Marshal.StringToBSTR(MyToString(par7))
        If Not par8 Is Nothing Then par8BSTR = Marshal.StringToBSTR(MyToString(par8))
        If Not par9 Is Nothing Then par9BSTR = Marshal.StringToBSTR(MyToString(par9))
        Dim b As IntPtr = S10messagetextHTML(Handle, a,
                                              par1BSTR, par2BSTR, par3BSTR, par4BSTR, par5BSTR, par6BSTR, par7BSTR, par8BSTR, par9BSTR)
        Marshal.FreeBSTR(a)
        If par1BSTR <> Nothing Then Marshal.FreeBSTR(par1BSTR)
        If par2BSTR <> Nothing Then Marshal.FreeBSTR(par2BSTR)
        If par3BSTR <> Nothing Then Marshal.FreeBSTR(par3BSTR)
        If par4BSTR <> Nothing Then Marshal.FreeBSTR(par4BSTR)
        If par5BSTR <> Nothing Then Marshal.FreeBSTR(par5BSTR)
        If par6BSTR <> Nothing Then Marshal.FreeBSTR(par6BSTR)
        If par7BSTR <> Nothing Then Marshal.FreeBSTR(par7BSTR)
        If par8BSTR <> Nothing Then Marshal.FreeBSTR(par8BSTR)
        If par9BSTR <> Nothing Then Marshal.FreeBSTR(par9BSTR)
        ' HTML entities from the host text are decoded. For example, &amp;lt; becomes <.
        Return HttpUtility.HtmlDecode(Marshal.PtrToStringBSTR(b))
    End Function

    ''' <summary>
    ''' Counterpart of MessageText for the explanation: same parameter marshaling, same HTML entry
    ''' style, and the entities are decoded in the same way.
    ''' </summary>
    Function MessageExplanation(ByVal msgid As String,
                                       Optional ByVal par1 As System.Object = Nothing,
                                       Optional ByVal par2 As System.Object = Nothing,
                                       Optional ByVal par3 As System.Object = Nothing,
                                       Optional ByVal par4 As System.Object = Nothing,
                                       Optional ByVal par5 As System.Object = Nothing,
                                       Optional ByVal par6 As System.Object = Nothing,
                                       Optional ByVal par7 As System.Object = Nothing,
                                       Optional ByVal par8 As System.Object = Nothing,
                                       Optional ByVal par9 As System.Object = Nothing) As String
        Dim a As IntPtr = Marshal.StringToBSTR(msgid)

        ' Convert parameters to BSTR
        Dim par1BSTR As IntPtr = 0
        Dim par2BSTR As IntPtr = 0
        Dim par3BSTR As IntPtr = 0
        Dim par4BSTR As IntPtr = 0
        Dim par5BSTR As IntPtr = 0
        Dim par6BSTR As IntPtr = 0
        Dim par7BSTR As IntPtr = 0
        Dim par8BSTR As IntPtr = 0
        Dim par9BSTR As IntPtr = 0
        If Not par1 Is Nothing Then par1BSTR = Marshal.StringToBSTR(MyToString(par1))
        If Not par2 Is Nothing Then par2BSTR = Marshal.StringToBSTR(MyToString(par2))
        If Not par3 Is Nothing Then par3BSTR = Marshal.StringToBSTR(MyToString(par3))
        If Not par4 Is Nothing Then par4BSTR = Marshal.StringToBSTR(MyToString(par4))
        If Not par5 Is Nothing Then par5BSTR = Marshal.StringToBSTR(MyToString(par5))
        If Not par6 Is Nothing Then par6BSTR = Marshal.StringToBSTR(MyToString(par6))
        If Not par7 Is Nothing Then par7BSTR = Marshal.StringToBSTR(MyToString(par7))
        If Not par8 Is Nothing Then par8BSTR = Marshal.StringToBSTR(MyToString(par8))
        If Not par9 Is Nothing Then par9BSTR = Marshal.StringToBSTR(MyToString(par9))
        Dim b As IntPtr = S10messageexplanationHTML(Handle, a,
                                              par1BSTR, par2BSTR, par3BSTR, par4BSTR, par5BSTR, par6BSTR, par7BSTR, par8BSTR, par9BSTR)
        Marshal.FreeBSTR(a)
        If par1BSTR <> Nothing Then Marshal.FreeBSTR(par1BSTR)
        If par2BSTR <> Nothing Then Marshal.FreeBSTR(par2BSTR)
        If par3BSTR <> Nothing Then Marshal.FreeBSTR(par3BSTR)
        If par4BSTR <> Nothing Then Marshal.FreeBSTR(par4BSTR)
        If par5BSTR <> Nothing Then Marshal.FreeBSTR(par5BSTR)
        If par6BSTR <> Nothing Then Marshal.FreeBSTR(par6BSTR)
        If par7BSTR <> Nothing Then Marshal.FreeBSTR(par7BSTR)
        If par8BSTR <> Nothing Then Marshal.FreeBSTR(par8BSTR)
        If par9BSTR <> Nothing Then Marshal.FreeBSTR(par9BSTR)
        Return HttpUtility.HtmlDecode(Marshal.PtrToStringBSTR(b))
    End Function

    ''' <summary>
    ''' Returns the text exactly as the host gives it, without decoding. ErrorMessage is its caller,
    ''' so ErrorMessageException text keeps its HTML entities.
    ''' </summary>
    Private Function MessageTextHTML(ByVal msgid As String,
                                       Optional ByVal par1 As System.Object = Nothing,
                                       Optional ByVal par2 As System.Object = Nothing,
                                       Optional ByVal par3 As System.Object = Nothing,
                                       Optional ByVal par4 As System.Object = Nothing,
                                       Optional ByVal par5 As System.Object = Nothing,
                                       Optional ByVal par6 As System.Object = Nothing,
                                       Optional ByVal par7 As System.Object = Nothing,
                                       Optional ByVal par8 As System.Object = Nothing,
                                       Optional ByVal par9 As System.Object = Nothing) As String
        Dim a As IntPtr = Marshal.StringToBSTR(msgid)

        Dim par1BSTR As IntPtr = 0
        Dim par2BSTR As IntPtr = 0
        Dim par3BSTR As IntPtr = 0
        Dim par4BSTR As IntPtr = 0
        Dim par5BSTR As IntPtr = 0
        Dim par6BSTR As IntPtr = 0
        Dim par7BSTR As IntPtr = 0
        Dim par8BSTR As IntPtr = 0
        Dim par9BSTR As IntPtr = 0
        If Not par1 Is Nothing Then par1BSTR = Marshal.StringToBSTR(MyToString(par1))
        If Not par2 Is Nothing Then par2BSTR = Marshal.StringToBSTR(MyToString(par2))
        If Not par3 Is Nothing Then par3BSTR = Marshal.StringToBSTR(MyToString(par3))
        If Not par4 Is Nothing Then par4BSTR = Marshal.StringToBSTR(MyToString(par4))
        If Not par5 Is Nothing Then par5BSTR = Marshal.StringToBSTR(MyToString(par5))
        If Not par6 Is Nothing Then par6BSTR = Marshal.StringToBSTR(MyToString(par6))
        If Not par7 Is Nothing Then par7BSTR = Marshal.StringToBSTR(MyToString(par7))
        If Not par8 Is Nothing Then par8BSTR = Marshal.StringToBSTR(MyToString(par8))
        If Not par9 Is Nothing Then par9BSTR = Marshal.StringToBSTR(MyToString(par9))
        Dim p As IntPtr = S10messagetextHTML(Handle, a,
                                              par1BSTR, par2BSTR, par3BSTR, par4BSTR, par5BSTR, par6BSTR, par7BSTR, par8BSTR, par9BSTR)
        Marshal.FreeBSTR(a)
        If par1BSTR <> Nothing Then Marshal.FreeBSTR(par1BSTR)
        If par2BSTR <> Nothing Then Marshal.FreeBSTR(par2BSTR)
        If par3BSTR <> Nothing Then Marshal.FreeBSTR(par3BSTR)
        If par4BSTR <> Nothing Then Marshal.FreeBSTR(par4BSTR)
        If par5BSTR <> Nothing Then Marshal.FreeBSTR(par5BSTR)
        If par6BSTR <> Nothing Then Marshal.FreeBSTR(par6BSTR)
        If par7BSTR <> Nothing Then Marshal.FreeBSTR(par7BSTR)
        If par8BSTR <> Nothing Then Marshal.FreeBSTR(par8BSTR)
        If par9BSTR <> Nothing Then Marshal.FreeBSTR(par9BSTR)
        Return Marshal.PtrToStringBSTR(p)

    End Function

    ''' <summary>
    ''' Undecoded explanation, the counterpart of MessageTextHTML; ErrorMessage uses it too.
    ''' </summary>
    Private Function MessageExplanationHTML(ByVal msgid As String,
                                       Optional ByVal par1 As System.Object = Nothing,
                                       Optional ByVal par2 As System.Object = Nothing,
                                       Optional ByVal par3 As System.Object = Nothing,
                                       Optional ByVal par4 As System.Object = Nothing,
                                       Optional ByVal par5 As System.Object = Nothing,
                                       Optional ByVal par6 As System.Object = Nothing,
                                       Optional ByVal par7 As System.Object = Nothing,
                                       Optional ByVal par8 As System.Object = Nothing,
                                       Optional ByVal par9 As System.Object = Nothing) As String
        Dim a As IntPtr = Marshal.StringToBSTR(msgid)

        Dim par1BSTR As IntPtr = 0
        Dim par2BSTR As IntPtr = 0
        Dim par3BSTR As IntPtr = 0
        Dim par4BSTR As IntPtr = 0
        Dim par5BSTR As IntPtr = 0
        Dim par6BSTR As IntPtr = 0
        Dim par7BSTR As IntPtr = 0
        Dim par8BSTR As IntPtr = 0
        Dim par9BSTR As IntPtr = 0
        If Not par1 Is Nothing Then par1BSTR = Marshal.StringToBSTR(MyToString(par1))
        If Not par2 Is Nothing Then par2BSTR = Marshal.StringToBSTR(MyToString(par2))
        If Not par3 Is Nothing Then par3BSTR = Marshal.StringToBSTR(MyToString(par3))
        If Not par4 Is Nothing Then par4BSTR = Marshal.StringToBSTR(MyToString(par4))
        If Not par5 Is Nothing Then par5BSTR = Marshal.StringToBSTR(MyToString(par5))
        If Not par6 Is Nothing Then par6BSTR = Marshal.StringToBSTR(MyToString(par6))
        If Not par7 Is Nothing Then par7BSTR = Marshal.StringToBSTR(MyToString(par7))
        If Not par8 Is Nothing Then par8BSTR = Marshal.StringToBSTR(MyToString(par8))
        If Not par9 Is Nothing Then par9BSTR = Marshal.StringToBSTR(MyToString(par9))
        Dim p As IntPtr = S10messageexplanationHTML(Handle, a,
                                              par1BSTR, par2BSTR, par3BSTR, par4BSTR, par5BSTR, par6BSTR, par7BSTR, par8BSTR, par9BSTR)
        Marshal.FreeBSTR(a)
        If par1BSTR <> Nothing Then Marshal.FreeBSTR(par1BSTR)
        If par2BSTR <> Nothing Then Marshal.FreeBSTR(par2BSTR)
        If par3BSTR <> Nothing Then Marshal.FreeBSTR(par3BSTR)
        If par4BSTR <> Nothing Then Marshal.FreeBSTR(par4BSTR)
        If par5BSTR <> Nothing Then Marshal.FreeBSTR(par5BSTR)
        If par6BSTR <> Nothing Then Marshal.FreeBSTR(par6BSTR)
        If par7BSTR <> Nothing Then Marshal.FreeBSTR(par7BSTR)
        If par8BSTR <> Nothing Then Marshal.FreeBSTR(par8BSTR)
        If par9BSTR <> Nothing Then Marshal.FreeBSTR(par9BSTR)
        Return Marshal.PtrToStringBSTR(p)

    End Function

    ''' <summary>
    ''' Looks a slot up by name. The host's record is read exactly as in FeedbackSlot, so the slot's
    ''' owner may be another object's bridge. It returns Nothing when the host returns 0.
    ''' </summary>
    Public Function SlotByName(ByVal name As String) As Slot
        Dim bsv As IntPtr = Marshal.StringToBSTR(name)
        Dim p As IntPtr = S10slotbyname(Handle, bsv)
        Marshal.FreeBSTR(bsv)
        If p = 0 Then Return Nothing
        Dim a As IntPtr = System.Runtime.InteropServices.Marshal.ReadIntPtr(p, 0)
        Dim index As Integer = System.Runtime.InteropServices.Marshal.ReadInt32(p, 4)
        Dim s As New Slot
        s.slot_ic = Marshal.GetTypedObjectForIUnknown(a, GetType(Global.S10Net.SmaragdBridge))
        s.slot_index = index
        Return s
    End Function
    ''' <summary>
    ''' Builds a slot on this bridge without asking the host first, then uses the slot's Name as the
    ''' test for existence: an empty Name gives Nothing.
    ''' </summary>
    Public Function SlotByIndex(ByVal index As Integer) As Slot
        Dim s As New Slot
        s.slot_ic = Me
        s.slot_index = index
        If s.Name = "" Then Return Nothing
        Return s
    End Function
    ''' <summary>
    ''' Passes filename to the host and converts the BSTR it returns.
    ''' </summary>
    Function UploadedFile(ByVal filename As String) As String

        Dim a As IntPtr = Marshal.StringToBSTR(filename)
        Dim b As IntPtr = S10uploadfilename(Handle, a)
        Marshal.FreeBSTR(a)
        Return Marshal.PtrToStringBSTR(b)

    End Function

    ''' <summary>
    ''' Returns True when the host returns 0 and False otherwise; in the second case the host's BSTR
    ''' text is copied into username. username is written only when the caller passed a non-Nothing
    ''' string, so pass a variable set to "" to receive the text. With the default Nothing it is
    ''' left alone.
    ''' </summary>
    Function LockObject(Optional ByRef username As String = Nothing) As Boolean
        Dim a As IntPtr = S10lockobject(Handle)
        If a = 0 Then
            If Not username Is Nothing Then username = ""
            Return True
        Else
            If Not username Is Nothing Then username = Marshal.PtrToStringBSTR(a)
            Return False
        End If
    End Function
    Function UnlockObject() As Boolean
        Return S10unlockobject(Handle)
    End Function

    ''' <summary>
    ''' Copy, DeepCopy and Delta pass this object's handle first and obj2's bridge handle, reached
    ''' through obj2.ComObject, second. They return the host's Integer unchanged.
    ''' </summary>
    Function Copy(ByVal obj2 As Any) As Integer
        Return S10copy(Handle, obj2.ComObject.Handle)
    End Function
    Function DeepCopy(ByVal obj2 As Any) As Integer
        Return S10deepcopy(Handle, obj2.ComObject.Handle)
    End Function
    ''' <summary>
    ''' Without a folder, 0 is sent for both the folder pointer and the attribute number; with one,
    ''' its rds and attrno are sent.
    ''' </summary>
    Function Delta(ByVal obj2 As Any, Optional t As Global.S10Net.Folder = Nothing) As Integer
        If t Is Nothing Then
            Return S10delta(Handle, obj2.ComObject.Handle, 0, 0)
        Else
            Return S10delta(Handle, obj2.ComObject.Handle, t.rds, t.attrno)
        End If
    End Function

    ''' <summary>
    ''' Returns "" when the host returns 0, otherwise the text of the returned BSTR; logonuser
    ''' defaults to True.
    ''' </summary>
    Function RfcExecute(Optional ByVal logonuser As Boolean = True) As String
        Dim a As IntPtr = S10rfc_execute(Handle, logonuser)
        If a = 0 Then Return ""
        Return Marshal.PtrToStringBSTR(a)
    End Function
    ''' <summary>
    ''' Sends a request with input and output folders, each passed as its rds pointer and attrno.
    ''' The native entry expects type before name, so the two are swapped here. deferred and id are
    ''' passed through, and all three BSTRs are freed after the call.
    ''' </summary>
    Function RfcRequest(ByVal name As String, ByVal type As String, ByVal input As Global.S10Net.Folder, ByVal output As Global.S10Net.Folder, Optional ByVal deferred As Boolean = False, Optional ByVal id As String = "") As Boolean
        Dim namebs As IntPtr = Marshal.StringToBSTR(name)
        Dim typebs As IntPtr = Marshal.StringToBSTR(type)
        Dim idbs As IntPtr = Marshal.StringToBSTR(id)
        Dim p As Boolean = S10rfc_request(Handle, typebs, namebs, input.rds, input.attrno, output.rds, output.attrno, deferred, idbs)
        Marshal.FreeBSTR(namebs)
        Marshal.FreeBSTR(typebs)
        Marshal.FreeBSTR(idbs)
        Return p
    End Function
    ''' <summary>
    ''' Calls S10rfc_resolve with the messages folder, passed as its rds pointer and attrno.
    ''' </summary>
    Function RfcExecuteDeferredCalls(ByVal messages As Global.S10Net.Folder) As Boolean
        Return S10rfc_resolve(Handle, messages.rds, messages.attrno)
    End Function
    ''' <summary>
    ''' Commit and rollback act through this object's handle. CallByName also calls DatabaseRollback
    ''' after an unexpected exception.
    ''' </summary>
    Function DatabaseCommit() As Boolean
        Return S10db_commit(Handle)
    End Function
    Function DatabaseRollback() As Boolean
        Return S10db_rollback(Handle)
    End Function
    ''' <summary>
    ''' ReleaseObject and AddRefObject forward to S10release and S10addref with this handle and
    ''' return their Integer unchanged.
    ''' </summary>
    Public Function ReleaseObject() As Integer
        Return S10release(Handle)
    End Function
    Public Function AddRefObject() As Integer
        Return S10addref(Handle)
    End Function

    ''' <summary>
    ''' Host class name of this object, converted from the returned BSTR.
    ''' </summary>
    ReadOnly Property Classname() As String
        Get
            Dim a As IntPtr = S10classname(Handle)
            Return Marshal.PtrToStringBSTR(a)
        End Get
    End Property
    Function TotalObjectCount() As Integer
        Return S10totalobjectcount(Handle)
    End Function
    ''' <summary>
    ''' Converts the BSTR the host returns as this object's table name.
    ''' </summary>
    Function DatabaseTablename() As String
        Dim a As IntPtr = S10db_tablename(Handle)
        Return Marshal.PtrToStringBSTR(a)
    End Function
    ''' <summary>
    ''' Works like DatabaseRead with the same cache default, and adds a deferred flag and an id. The
    ''' id is sent as a BSTR and freed after the call.
    ''' </summary>
    Function RfcDatabaseRead(Optional ByVal withcache As Boolean = True,
                             Optional deferred As Boolean = False,
                             Optional id As String = "") As Boolean

        Dim idbs As IntPtr = Marshal.StringToBSTR(id)
        Dim p As Boolean = S10rfc_db_read(Handle, withcache, deferred, idbs)
        Marshal.FreeBSTR(idbs)
        Return p
    End Function
    ''' <summary>
    ''' Works like DatabaseSelect, and adds deferred and id; the command and id BSTRs are both freed
    ''' after the call.
    ''' </summary>
    Function RfcDatabaseSelect(ByVal command As String, Optional deferred As Boolean = False, Optional id As String = "") As Boolean
        Dim commandbs As IntPtr = Marshal.StringToBSTR(command)
        Dim idbs As IntPtr = Marshal.StringToBSTR(id)
        Dim p As Boolean = S10rfc_db_select(Handle, commandbs, deferred, idbs)
        Marshal.FreeBSTR(commandbs)
        Marshal.FreeBSTR(idbs)
        Return p
    End Function
    ''' <summary>
    ''' sel defaults to True; False is passed to the host as it is.
    ''' </summary>
    Function SelectAllCells(Optional ByVal sel As Boolean = True) As Boolean
        Return S10select_all_cells(Handle, sel)
    End Function
    ''' <summary>
    ''' Passes no handle from this object, so it does not need OnCreate to have bound one.
    ''' </summary>
    Function RfcLogoff() As Boolean
        Return S10rfclogoff()
    End Function
    ''' <summary>
    ''' Converts the BSTR that S10identification returns for this object.
    ''' </summary>
    ReadOnly Property ServerId() As String
        Get
            Dim a As IntPtr = S10identification(Handle)
            Return Marshal.PtrToStringBSTR(a)
        End Get
    End Property
End Class
