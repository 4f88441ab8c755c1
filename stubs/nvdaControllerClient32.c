/* Stand-in for the NVDA screen reader's controller client (nvdaControllerClient32.dll), which
   only a Windows machine running NVDA has: instead of speaking the text it prints it on one line
   of standard output, marked NVDA. */
#include <stdint.h>
#include <stdio.h>

/* The caller passes the address of a BSTR, UTF-16 text ending in a zero, and it is printed as
   UTF-8. Returns 0, NVDA's success. */
int64_t nvdaController_speakText(int64_t texto)
{
	const uint16_t *c = (const uint16_t *)(intptr_t)texto;
	fputs("NVDA: ", stdout);
	for (; *c; c++) {
		uint32_t u = *c;
		if (u >= 0xD800 && u < 0xDC00 && c[1] >= 0xDC00 && c[1] < 0xE000)
			u = 0x10000 + ((u - 0xD800) << 10) + (*++c - 0xDC00);
		if (u < 0x80)
			putchar(u);
		else if (u < 0x800)
			printf("%c%c", 0xC0 | u >> 6, 0x80 | (u & 0x3F));
		else if (u < 0x10000)
			printf("%c%c%c", 0xE0 | u >> 12, 0x80 | (u >> 6 & 0x3F), 0x80 | (u & 0x3F));
		else
			printf("%c%c%c%c", 0xF0 | u >> 18, 0x80 | (u >> 12 & 0x3F), 0x80 | (u >> 6 & 0x3F), 0x80 | (u & 0x3F));
	}
	putchar('\n');
	fflush(stdout);
	return 0;
}
