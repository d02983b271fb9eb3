/* Stand-in for the native licence libraries BQTimeLock2014.dll and BQConnection2014.dll, which
 * 001_ElriTec/src/TimeLockRegLic.vb calls through Declare. It ALWAYS REFUSES: no key, registration
 * or evaluation passes it. Mono maps both DLL names to this library with the <dllmap> entries in
 * 001_ElriTec/src/ElriTec.dll.config. Build: cc -shared -fPIC -o libbqlicensing.so bqlicensing.c
 * The string arguments (Ansi char buffers) are never read or written. */

/* gf_CheckTimeLock passes this on; -1 is its own failure value (not registered, evaluation over),
 * unlike 0 (registered) and 999/1000 (evaluation running). */
int CheckTimeLockInternal(void *coName, void *prodCode, void *appendChars, void *appName,
                          void *helpFile, int helpMapId, int fromUserManag)
{
    return -1;
}

/* 0 would mean a valid key; -1 means the key data is not valid. */
int IsRegKeyOK(void *regKey, void *coName, void *prodCode, void *appendChars)
{
    return -1;
}

int IsLicKeyOk(void *licKey, void *nUsers, void *coName, void *prodCode, void *appendChars)
{
    return -1;
}

/* -1 would mean success, 0 is failure. */
int gf_WriteRegKey(void *regKey, void *appCode, void *appendChars)
{
    return 0;
}

int RegisterEval(void *evalKey, void *appCode, void *appChars)
{
    return 0;
}

/* BQConnection2014.dll: no connection string is handed out; 0 is failure. */
int GetDBConnectString(void *appTitle, void *appPath, void *connectionString, void *dbFilePath,
                       void *errMsg, void *regKeySearched)
{
    return 0;
}
