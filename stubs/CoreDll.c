/* Stand-in for the device's Windows CE core library, CoreDll.dll, built as libCoreDll.so beside
   the program. It exports only RegFlushKey, which the program calls after an update; the registry
   here is already kept on disk, so it answers ERROR_SUCCESS (0). */
int RegFlushKey(int hkey)
{
    (void)hkey;
    return 0;
}
