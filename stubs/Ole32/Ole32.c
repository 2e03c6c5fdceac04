/* Stand-in for Ole32.dll (Windows COM), which this machine lacks: CoRegisterMessageFilter for
   GarveVio.OleMessageFilter. There is no COM message loop here, so a filter is accepted and never
   called; no previous filter is reported. Built by Ole32.vbproj into libOle32.so, which Mono
   finds beside the assemblies for DllImport("Ole32.dll"). */
int CoRegisterMessageFilter(void *newFilter, void **oldFilter)
{
    if (oldFilter)
        *oldFilter = 0;
    return 0; /* S_OK */
}
