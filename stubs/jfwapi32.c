/* Stand-in for the JAWS screen reader's API (jfwapi32.dll), which only a Windows machine running
   JAWS has: instead of speaking the text it prints it on one line of standard output, marked
   JAWS. */
#include <stdio.h>

/* The text comes as an ANSI string, which is UTF-8 under Mono. Returns TRUE, as JAWS does when
   it speaks. */
int JFWSayString(const char *texto, int interrumpir)
{
	printf("JAWS: %s\n", texto);
	fflush(stdout);
	return 1;
}
