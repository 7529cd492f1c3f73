/* Stand-in for the Windows multimedia timer DLL (winmm.dll), which Linux lacks.
   Only the two functions that src/Timer.vb declares. Linux timers already have
   millisecond resolution, so there is nothing more to set.
   Build: gcc -shared -fPIC -o stubs/libwinmm.so stubs/winmm.c */
#define TIMERR_NOERROR 0
#define TIMERR_NOCANDO 97

int timeBeginPeriod(int period) { return period >= 1 ? TIMERR_NOERROR : TIMERR_NOCANDO; }

int timeEndPeriod(int period) { return period >= 1 ? TIMERR_NOERROR : TIMERR_NOCANDO; }
