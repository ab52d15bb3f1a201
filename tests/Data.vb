Imports Npgsql

''' <summary>The tests' own rows in the lab database: clinics, patients, tests and requests.</summary>
Public Module Data
    Private Const ConnectionString As String = "Host=127.0.0.1;Port=5432;Database=labportal;Username=labportal;Password=labportal"
    Private ReadOnly Unique As New Random()

    Public Function Scalar(ByVal Sql As String, ParamArray Values() As Object) As Object
        Using Connection As New NpgsqlConnection(ConnectionString)
            Connection.Open()
            Using Command As New NpgsqlCommand(Sql, Connection)
                For Index As Integer = 0 To Values.Length - 1
                    Command.Parameters.AddWithValue("p" & Index, Values(Index))
                Next
                Return Command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A new referring clinic, and the tests the requests use: TCBC (blood, sub tests THB and TWBC, 4 hours),
    ''' TGLU (blood, 30 minutes, also a sub test of TCBC2), TURE (urine, 1 day).</summary>
    Public Function NewClinic() As String
        Scalar("INSERT INTO sample_type VALUES ('TBL', 'Blood'), ('TUR', 'Urine') ON CONFLICT DO NOTHING;" &
               "INSERT INTO test VALUES ('TCBC', 'Blood Count', 'CBC', 'TBL', 'H', 4, 'HEM', 'E'), ('THB', 'Haemoglobin', 'HB', 'TBL', 'H', 4, 'HEM', NULL)," &
               "('TWBC', 'White Cells', 'WBC', 'TBL', 'H', 4, 'HEM', NULL), ('TGLU', 'Glucose', 'GLU', 'TBL', NULL, 30, 'BIO', NULL)," &
               "('TCBC2', 'Blood Count Plus', 'CBC2', 'TBL', 'H', 5, 'HEM', NULL), ('TURE', 'Urine Routine', 'URE', 'TUR', 'D', 1, 'CP', NULL) ON CONFLICT DO NOTHING;" &
               "INSERT INTO test_component VALUES ('TCBC', 'THB'), ('TCBC', 'TWBC'), ('TCBC2', 'THB'), ('TCBC2', 'TGLU') ON CONFLICT DO NOTHING")
        Dim Code As String = "RH" & Unique.Next(100000000)
        Scalar("INSERT INTO ref_hospital VALUES (@p0, 'Clinic ' || @p0)", Code)
        Return Code
    End Function

    ''' <summary>A new patient, born 1 Jan 1990, with a number in the stored form PT and six digits.</summary>
    Public Function NewPatient(ByVal Name As String, Optional ByVal Mobile As String = "", Optional ByVal RefMrNo As String = "") As String
        Dim PtNo As String = "PT" & Unique.Next(1000000).ToString("000000")
        Scalar("INSERT INTO patient VALUES (@p0, 'Mr', @p1, 'M', '1990-01-01', @p2, @p3, 'SVC1', 'DR01')", PtNo, Name, Mobile, RefMrNo)
        Return PtNo
    End Function

    ''' <summary>A request of the clinic for the patient, dated DaysAgo days back, with one item a test.</summary>
    Public Function NewRequest(ByVal Clinic As String, ByVal PtNo As String, ByVal DaysAgo As Integer, ParamArray Tests() As String) As Integer
        Dim PrSlno As Integer = CInt(Scalar("INSERT INTO request (pr_date, mh_code, rh_code, pt_no, do_code, rfdocode, ou_code) " &
            "VALUES (now() - make_interval(days => @p0), 'MH01', @p1, @p2, 'DR01', 'REF9', 'LAB01') RETURNING pr_slno", DaysAgo, Clinic, PtNo))
        For Index As Integer = 0 To Tests.Length - 1
            Scalar("INSERT INTO request_item (pr_slno, prn_itemslno, pd_code) VALUES (@p0, @p1, @p2)", PrSlno, Index + 1, Tests(Index))
        Next
        Return PrSlno
    End Function

    ''' <summary>Gives all the request's tests one sample number, as the lab's own screens would; Status A or R as the lab decided, or DBNull.</summary>
    Public Function AddSample(ByVal PrSlno As Integer, ByVal Status As Object) As String
        Return CStr(Scalar("WITH n AS (SELECT 'X' || nextval('sample_number_seq') AS no) INSERT INTO sample (smc_slno, pr_slno, prn_itemslno, sub_pdcode, smc_status) " &
            "SELECT n.no, ri.pr_slno, ri.prn_itemslno, COALESCE(tc.sub_pdcode, ri.pd_code), @p1 FROM n, request_item ri " &
            "LEFT JOIN test_component tc ON tc.pd_code = ri.pd_code WHERE ri.pr_slno = @p0 RETURNING smc_slno", PrSlno, Status))
    End Function
End Module
