/*
 * Stand-in for the Windows SpatiaLite library libspatialite-1.dll (not the real library).
 * pelritoDBaccess opens SQLite data sources with SELECT load_extension('libspatialite-1.dll');
 * SQLite looks for the entry point sqlite3_spatialite_init, which it derives from that file name.
 * This shim, built as libspatialite-1.dll (welsaRio.vbproj runs gcc on a build), hands the call on
 * to Debian's SpatiaLite module mod_spatialite (package libsqlite3-mod-spatialite).
 * The folder holding the built file must be on LD_LIBRARY_PATH (stubs/spatialite/bin).
 */
int sqlite3_modspatialite_init(void *db, char **pzErrMsg, const void *pApi);

int sqlite3_spatialite_init(void *db, char **pzErrMsg, const void *pApi)
{
    return sqlite3_modspatialite_init(db, pzErrMsg, pApi);
}
