/* Stand-in for the line adapter's HI-NET32USB.dll, for running without the device.
   回線アダプタDLLの代役: 開いたチャネルを覚え、呼び出しを標準エラーに出すだけ。
   Build: gcc -shared -fPIC -o <folder of BscVbP.exe>/libHI-NET32USB.dll.so stubs/HI-NET32USB.c */
#include <stdio.h>

/* オープン済みチャネル */
static char chOpen[65536];

short bscopen(short ch, const char *Id1, const char *Id2, short MODE, short PROT, short BPS)
{
    fprintf(stderr, "bscopen %d %s %s %d %d %d\n", ch, Id1, Id2, MODE, PROT, BPS);
    /* 回線は既にオープンされています */
    if (chOpen[(unsigned short)ch])
        return 5;
    chOpen[(unsigned short)ch] = 1;
    return 0;
}

short timerset(short ch, short Tm1, short Tm2, short Tm3, short Tm4, short TM5)
{
    fprintf(stderr, "timerset %d %d %d %d %d %d\n", ch, Tm1, Tm2, Tm3, Tm4, TM5);
    /* 回線がオープンされていません */
    return chOpen[(unsigned short)ch] ? 0 : 6;
}

short retryset(short ch, short R1, short R2, short R3, short R4, short R5)
{
    fprintf(stderr, "retryset %d %d %d %d %d %d\n", ch, R1, R2, R3, R4, R5);
    return chOpen[(unsigned short)ch] ? 0 : 6;
}
