/* Stand-in for the Windows service manager's SetServiceStatus in advapi32.dll, which Mono has
   not: built into libadvapi32.so beside the service, where Mono finds it. There is no service
   manager to tell, so it only reports success. */
int SetServiceStatus(void *handle, void *status)
{
    return 1;
}
