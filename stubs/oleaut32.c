/* Stand-in for OleCreatePropertyFrame of Windows' oleaut32, which this machine lacks: it shows no
   frame, prints one line with the caption, the numbers of objects and pages it was given and the
   first field of each page's CLSID, and returns S_OK. Built to liboleaut32.so beside the library
   by src/DirectShowLib.vbproj. */
#include <stdio.h>
#include <stdint.h>

int OleCreatePropertyFrame(void *hwndOwner, unsigned x, unsigned y, const uint16_t *caption,
                           unsigned cObjects, void **ppUnk, unsigned cPages, const uint32_t *pPageClsID,
                           unsigned lcid, unsigned dwReserved, void *pvReserved)
{
    printf("Proprietà \"");
    for (; caption && *caption; caption++)
        putchar(*caption < 128 ? *caption : '?');
    printf("\": oggetti %u, pagine %u", cObjects, cPages);
    for (unsigned i = 0; i < cPages; i++)
        printf(" %08x", pPageClsID[4 * i]);
    printf("\n");
    fflush(stdout);
    return 0;
}
