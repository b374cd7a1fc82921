/* Stand-in for the HP handheld's system library ipaqutil.dll, written from its caller
   (modHPiPAQ.vb); built as lib/libipaqutil.so by build.sh. Only the WLAN radio is stood in: its
   state (1 on, 0 off) is kept while the process runs and starts on. */
static int g_wlan = 1;

int iPAQGetWLANRadioStatus(int *status) { *status = g_wlan; return 1; }
int iPAQSetWLANRadio(int *status) { g_wlan = *status; return 1; }
