' Usage, from any test of this project:
'     Dim repo = TestRepository.Create()
' gives a RomaneioRepository over its own new SQLite file in the temp folder, already
' Initialize()d (tables and the master user made, as Sub Main does). Pass initialize:=False to
' get it untouched. The SQLite provider is set once, the way Program.vb sets it, before the
' first repository is made. Every call has its own file, so tests may run in parallel.
Friend Module TestRepository
    Private ReadOnly ProviderLock As New Object()
    Private _providerSet As Boolean

    Friend Function Create(Optional initialize As Boolean = True) As RomaneioRepository
        SyncLock ProviderLock
            If Not _providerSet Then
                SQLitePCL.raw.SetProvider(New SQLitePCL.SQLite3Provider_e_sqlite3())
                _providerSet = True
            End If
        End SyncLock

        Dim dir = Path.Combine(Path.GetTempPath(), "SistemaRomaneioTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim dbPath = Path.Combine(dir, "romaneio.db")
        ' The repository takes its path from where the program runs; it is pointed at the temp file.
        Dim repo As New RomaneioRepository()
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        GetType(RomaneioRepository).GetField("_dbPath", flags).SetValue(repo, dbPath)
        GetType(RomaneioRepository).GetField("_connectionString", flags).SetValue(repo, $"Data Source={dbPath}")
        If initialize Then repo.Initialize()
        Return repo
    End Function
End Module
