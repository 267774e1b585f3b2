' Stand-in of the vendor framework (PEx.Common.clsDocument), written from the library's call sites: creates,
' loads, authorises, cancels and deletes document headers of DSDBA.DOCUMENTS.

Namespace PEx.Common

    ''' <summary>
    ''' A document of the document system. Set DatabaseLogon (connection, company, user) first. Results come
    ''' back as True/False and ReturnCode (1000 = success; other codes have texts through
    ''' clsProactisLookups.GetImportErrorText); nothing is thrown.
    ''' </summary>
    Public Class clsDocument

        Friend Const RC_OK As Integer = 1000
        Friend Const RC_NO_LOGON As Integer = 1001
        Friend Const RC_NO_COMPANY As Integer = 1002
        Friend Const RC_NO_TYPE As Integer = 1003
        Friend Const RC_NO_DATE As Integer = 1004
        Friend Const RC_NO_PROTOTYPE As Integer = 1005
        Friend Const RC_NO_NUMBER As Integer = 1006
        Friend Const RC_NOT_FOUND As Integer = 1007
        Friend Const RC_DATABASE As Integer = 1009

        Private mstrCompany As String = ""
        Private mstrStatus As String = ""
        Private mstrStatusBeforeAuthorise As String = ""
        Private mstrAccountTitle As String

        ''' <summary>
        ''' The owner and the option text (always Nothing and "") change nothing.
        ''' </summary>
        Public Sub New(ByVal objOwner As Object, Optional ByVal strOption As String = "")
        End Sub

        Public Property DatabaseLogon As clsDatabaseLogon
        ''' <summary>COMPANY; DatabaseLogon.CompanyCode when not set.</summary>
        Public Property Company As String
            Get
                If mstrCompany = "" AndAlso DatabaseLogon IsNot Nothing Then Return If(DatabaseLogon.CompanyCode, "")
                Return mstrCompany
            End Get
            Set(ByVal Value As String)
                mstrCompany = If(Value, "")
            End Set
        End Property
        Public Property DocumentNumber As String = ""
        ''' <summary>STATUS of the loaded document ("A" authorised, "UA" not yet, "ZZ" cancelled).</summary>
        Public ReadOnly Property DocStatus As String
            Get
                Return mstrStatus
            End Get
        End Property
        Public Property DocumentType As String = ""
        Public Property DocumentDate As Date
        Public Property DocumentReference As String = ""
        Public Property Reference1 As String = ""
        Public Property Reference2 As String = ""
        Public Property Reference3 As String = ""
        Public Property Reference4 As String = ""
        Public Property Reference5 As String = ""
        Public Property Reference6 As String = ""
        Public Property CreateUser As String = ""
        Public Property CreateDate As Date
        Public Property Ledger As String = ""
        Public Property Account As String = ""
        Public Property UseClientAccountAddress As Boolean
        Public Property DocCurrencyCode As String = ""
        Public Property AccCurrencyCode As String = ""
        Public Property Department As String = ""
        Public Property ExtRecID As Integer
        Public Property ReturnCode As Integer

        Private ReadOnly Property ConnectString As String
            Get
                Return If(DatabaseLogon Is Nothing, "", DatabaseLogon.ConnectString)
            End Get
        End Property

        ''' <summary>
        ''' True when a document with this number exists for the company.
        ''' </summary>
        Public Function AlreadyExists(ByVal strDocNo As String) As Boolean
            Try
                Return GetTable(ConnectString, "SELECT DOCUMENT_NO FROM DSDBA.DOCUMENTS WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo",
                                "@Company", Company, "@DocNo", If(strDocNo, "")).Rows.Count > 0
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Loads the document DocumentNumber of the company. False when it does not exist. The arguments
        ''' (always False, "") change nothing.
        ''' </summary>
        Public Function LoadFromDatabase(ByVal blnFlag As Boolean, ByVal strOption As String) As Boolean
            Try
                Dim dt As DataTable = GetTable(ConnectString, "SELECT * FROM DSDBA.DOCUMENTS WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo",
                                               "@Company", Company, "@DocNo", If(DocumentNumber, ""))
                If dt.Rows.Count = 0 Then ReturnCode = RC_NOT_FOUND : Return False
                Dim dr As DataRow = dt.Rows(0)
                DocumentType = ColStr(dr, "DOCUMENT_TYPE")
                DocumentDate = CDate(Col(dr, "DOCUMENT_DATE", Nothing))
                CreateDate = CDate(Col(dr, "CREATED_DATE", Nothing))
                CreateUser = ColStr(dr, "CREATED_BY")
                mstrStatus = If(ColStr(dr, "STATUS") = "", "UA", ColStr(dr, "STATUS"))
                DocumentReference = ColStr(dr, "REFERENCE")
                Reference1 = ColStr(dr, "REFERENCE_1")
                Reference2 = ColStr(dr, "REFERENCE_2")
                Reference3 = ColStr(dr, "REFERENCE_3")
                Reference4 = ColStr(dr, "REFERENCE_4")
                Reference5 = ColStr(dr, "REFERENCE_5")
                Reference6 = ColStr(dr, "REFERENCE_6")
                Ledger = ColStr(dr, "LEDGER")
                Account = ColStr(dr, "ACCOUNT")
                DocCurrencyCode = ColStr(dr, "DOCUMENT_CURRENCY")
                AccCurrencyCode = ColStr(dr, "ACCOUNT_CURRENCY")
                Department = ColStr(dr, "DEPARTMENT")
                ExtRecID = CInt(Col(dr, "EXTRECID", 0))
                ReturnCode = RC_OK
                Return True
            Catch ex As Exception
                ReturnCode = RC_DATABASE
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Starts a new document from prototype intPrototype (DSDBA.DOCUMENT_PROTOTYPES: its document type,
        ''' label and starting status). With intNo the number is the prototype's label and intNo, unless
        ''' DocumentNumber was set already. The first and third arguments change nothing. ReturnCode 1000 on
        ''' success.
        ''' </summary>
        Public Function CreateNew(ByVal blnFlag As Boolean, ByVal intPrototype As Integer, Optional ByVal objOption As Object = Nothing,
                                  Optional ByVal intNo As Integer = 0) As Boolean
            Try
                Dim dt As DataTable = GetTable(ConnectString, "SELECT * FROM DSDBA.DOCUMENT_PROTOTYPES WHERE PROTOTYPE_ID = @Id",
                                               "@Id", intPrototype)
                If dt.Rows.Count = 0 Then ReturnCode = RC_NO_PROTOTYPE : Return False
                Dim dr As DataRow = dt.Rows(0)
                DocumentType = ColStr(dr, "DOCUMENT_TYPE")
                mstrStatus = ColStr(dr, "STATUS")
                If DocumentNumber = "" AndAlso intNo > 0 Then DocumentNumber = ColStr(dr, "DOCUMENT_LABEL") & intNo.ToString()
                DocumentDate = Date.Today
                CreateDate = Date.Today
                If DatabaseLogon IsNot Nothing Then CreateUser = DatabaseLogon.UserName
                ReturnCode = RC_OK
                Return True
            Catch ex As Exception
                ReturnCode = RC_DATABASE
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Takes the name of the account from the account master (SQSDBA.M_ACCOUNT_GBP TITLE of Ledger and
        ''' Account) as the document title; none when the account is not found. UseClientAccountAddress
        ''' (always False) changes nothing.
        ''' </summary>
        Public Sub PopulateAccountAddress()
            mstrAccountTitle = Nothing
            Try
                Dim dt As DataTable = GetTable(ConnectString, "SELECT TITLE FROM SQSDBA.M_ACCOUNT_GBP WHERE LEDGER = @Ledger AND ACCOUNT = @Account",
                                               "@Ledger", If(Ledger, ""), "@Account", If(Account, ""))
                If dt.Rows.Count > 0 AndAlso Not dt.Rows(0).IsNull(0) Then mstrAccountTitle = CStr(dt.Rows(0)(0))
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Checks the header is complete enough to insert: logon, company, document type and date. On False,
        ''' ReturnCode holds the reason.
        ''' </summary>
        Public Function Validate() As Boolean
            If DatabaseLogon Is Nothing OrElse String.IsNullOrEmpty(ConnectString) Then
                ReturnCode = RC_NO_LOGON
            ElseIf Company = "" Then
                ReturnCode = RC_NO_COMPANY
            ElseIf String.IsNullOrEmpty(DocumentType) Then
                ReturnCode = RC_NO_TYPE
            ElseIf DocumentDate = Nothing Then
                ReturnCode = RC_NO_DATE
            Else
                ReturnCode = RC_OK
            End If
            Return ReturnCode = RC_OK
        End Function

        ''' <summary>
        ''' Writes the header as document strLabel &amp; intNo (a number the caller reserved; DOCUMENT_RANGES is
        ''' left alone), or rewrites the existing document of that number. DocumentNumber then reads strLabel
        ''' &amp; intNo. ReturnCode 1000 on success.
        ''' </summary>
        Public Function Insert(ByVal strLabel As String, ByVal intNo As Integer) As Boolean
            If Not Validate() Then Return False
            If String.IsNullOrEmpty(strLabel) OrElse intNo <= 0 Then ReturnCode = RC_NO_NUMBER : Return False
            Try
                DocumentNumber = strLabel & intNo.ToString()
                Dim values = Map("DOCUMENT_TYPE", DocumentType, "DOCUMENT_DATE", DocumentDate,
                                 "CREATED_DATE", If(CreateDate = Nothing, Date.Today, CreateDate), "CREATED_BY", CreateUser,
                                 "STATUS", If(mstrStatus = "", "UA", mstrStatus), "DOCUMENT_TITLE", mstrAccountTitle,
                                 "REFERENCE", DocumentReference, "REFERENCE_1", Reference1, "REFERENCE_2", Reference2,
                                 "REFERENCE_3", Reference3, "REFERENCE_4", Reference4, "REFERENCE_5", Reference5, "REFERENCE_6", Reference6,
                                 "LEDGER", Ledger, "ACCOUNT", Account, "DOCUMENT_CURRENCY", DocCurrencyCode, "ACCOUNT_CURRENCY", AccCurrencyCode,
                                 "DEPARTMENT", Department, "EXTRECID", ExtRecID, "DOCUMENT_NET_VALUE", 0.0, "EXCHANGE_RATE", 1.0,
                                 "COPIES_PRINTED", 0)
                If SaveRow(ConnectString, "DSDBA.DOCUMENTS", Map("COMPANY", Company, "DOCUMENT_NO", DocumentNumber), values) <> 1 Then
                    ReturnCode = RC_DATABASE : Return False
                End If
                mstrStatus = CStr(values("STATUS"))
                ReturnCode = RC_OK
                Return True
            Catch ex As Exception
                ReturnCode = RC_DATABASE
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Authorises the document (STATUS 'A') as of dtDate. False when it is missing, cancelled or already
        ''' authorised. The flags (always True, False, True, False) change nothing.
        ''' </summary>
        Public Function AuthoriseDocument(ByVal blnFlag1 As Boolean, ByVal dtDate As Date, ByVal blnFlag2 As Boolean,
                                          ByVal blnFlag3 As Boolean, ByVal blnFlag4 As Boolean) As Boolean
            Try
                Dim dt As DataTable = GetTable(ConnectString, "SELECT STATUS FROM DSDBA.DOCUMENTS WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo",
                                               "@Company", Company, "@DocNo", If(DocumentNumber, ""))
                If dt.Rows.Count = 0 Then ReturnCode = RC_NOT_FOUND : Return False
                Dim strStatus As String = If(dt.Rows(0).IsNull(0), "UA", CStr(dt.Rows(0)(0)))
                If strStatus = "A" OrElse strStatus = "ZZ" Then Return False
                If Execute(ConnectString, "UPDATE DSDBA.DOCUMENTS SET STATUS = 'A', AUTHORISED_DATE = @Date" &
                           " WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo",
                           "@Date", dtDate.Date, "@Company", Company, "@DocNo", DocumentNumber) <> 1 Then Return False
                mstrStatusBeforeAuthorise = strStatus
                mstrStatus = "A"
                ReturnCode = RC_OK
                Return True
            Catch ex As Exception
                ReturnCode = RC_DATABASE
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Undoes AuthoriseDocument: the document gets back the status it had before.
        ''' </summary>
        Public Function UnAuthoriseDocument() As Boolean
            Try
                If Execute(ConnectString, "UPDATE DSDBA.DOCUMENTS SET STATUS = @Status, AUTHORISED_DATE = NULL" &
                           " WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo AND STATUS = 'A'",
                           "@Status", If(mstrStatusBeforeAuthorise = "", "UA", mstrStatusBeforeAuthorise), "@Company", Company,
                           "@DocNo", If(DocumentNumber, "")) <> 1 Then Return False
                mstrStatus = If(mstrStatusBeforeAuthorise = "", "UA", mstrStatusBeforeAuthorise)
                Return True
            Catch ex As Exception
                ReturnCode = RC_DATABASE
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Cancels the document: STATUS 'ZZ', CANCELLED_BY the logon user, CANCELLATION_DATE now. Nothing
        ''' happens when it does not exist. The flag (always False) changes nothing.
        ''' </summary>
        Public Function SetAsCancelled(ByVal blnFlag As Boolean) As Boolean
            Try
                If Execute(ConnectString, "UPDATE DSDBA.DOCUMENTS SET STATUS = 'ZZ', CANCELLED_BY = @User, CANCELLATION_DATE = @Date" &
                           " WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo",
                           "@User", If(DatabaseLogon.UserName, ""), "@Date", Date.Now, "@Company", Company, "@DocNo", If(DocumentNumber, "")) <> 1 Then
                    ReturnCode = RC_NOT_FOUND : Return False
                End If
                mstrStatus = "ZZ"
                ReturnCode = RC_OK
                Return True
            Catch ex As Exception
                ReturnCode = RC_DATABASE
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the document with its surcharges, sub-items, lines and cross-references. True when the
        ''' header was deleted. The flags (always False, False) change nothing.
        ''' </summary>
        Public Function DeleteSeafoodDocument(ByVal blnFlag1 As Boolean, ByVal blnFlag2 As Boolean) As Boolean
            Try
                Dim strDocNo As String = If(DocumentNumber, "")
                Dim intLabelLength As Integer = LabelLength(strDocNo)
                Dim intNo As Integer
                If Integer.TryParse(strDocNo.Substring(intLabelLength), intNo) Then
                    Execute(ConnectString, "DELETE FROM PCSDBA.D_DOCUMENT_SURCHARGES WHERE COMPANY = @Company AND DOCUMENT_LABEL = @Label AND DOCUMENT_NO = @No",
                            "@Company", Company, "@Label", strDocNo.Substring(0, intLabelLength), "@No", intNo)
                End If
                Execute(ConnectString, "DELETE FROM PCSDBA.D_DOCUMENT_SUBITEMS WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo", "@Company", Company, "@DocNo", strDocNo)
                Execute(ConnectString, "DELETE FROM DSDBA.DOCUMENT_ITEMS WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo", "@Company", Company, "@DocNo", strDocNo)
                Execute(ConnectString, "DELETE FROM DSDBA.DOCUMENT_XREF WHERE DOCUMENT_NO = @DocNo", "@DocNo", strDocNo)
                If Execute(ConnectString, "DELETE FROM DSDBA.DOCUMENTS WHERE COMPANY = @Company AND DOCUMENT_NO = @DocNo", "@Company", Company, "@DocNo", strDocNo) <> 1 Then
                    ReturnCode = RC_NOT_FOUND : Return False
                End If
                ReturnCode = RC_OK
                Return True
            Catch ex As Exception
                ReturnCode = RC_DATABASE
                Return False
            End Try
        End Function

    End Class

End Namespace
