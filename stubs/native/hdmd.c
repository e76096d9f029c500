/* Stand-in for the clinic program's hdmd.drv (stubs/): GR encrypts (R = 1) or decrypts (R = 2)
   a record's version text p3 into B, null-terminated, keyed by the record's counter I. The
   transform is our own: each byte is XORed with a key stream from the counter and written as two
   hex digits. Text that does not decrypt gives an empty B. T (add trash) is not used. */
#include <string.h>

static unsigned char key(int counter, size_t i)
{
    return (unsigned char)((counter * 31 + (int)i * 7 + 0x5A) & 0xFF);
}

static int hex(char c)
{
    if (c >= '0' && c <= '9') return c - '0';
    if (c >= 'A' && c <= 'F') return c - 'A' + 10;
    return -1;
}

void GR(int R, int I, int T, const char *p3, char *B)
{
    static const char digits[] = "0123456789ABCDEF";
    size_t n = strlen(p3), i;
    (void)T;
    if (R == 1) {
        for (i = 0; i < n; i++) {
            unsigned char c = (unsigned char)p3[i] ^ key(I, i);
            B[2 * i] = digits[c >> 4];
            B[2 * i + 1] = digits[c & 15];
        }
        B[2 * n] = 0;
    } else {
        if (n % 2) { B[0] = 0; return; }
        for (i = 0; i < n / 2; i++) {
            int h = hex(p3[2 * i]), l = hex(p3[2 * i + 1]);
            if (h < 0 || l < 0) { B[0] = 0; return; }
            B[i] = (char)(((h << 4) | l) ^ key(I, i));
        }
        B[n / 2] = 0;
    }
}
