/* Stand-in for user32.dll's SetProcessDPIAware, which Starter.Main calls; under Mono on Linux it is
   found as libuser32.so through LD_LIBRARY_PATH. It only reports success: there is no DPI to set. */
int SetProcessDPIAware(void)
{
    return 1;
}
