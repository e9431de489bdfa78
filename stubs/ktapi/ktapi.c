/* Stand-in for ktapi.dll, the GPIO board's native driver, which is not on these machines.
 * It keeps the pins in memory: every call answers 1 (OK), GetGPIOValue gives back the value
 * last set, and each change of a pin's value is printed on standard error as "GPIO <pin> = <value>".
 * Build: gcc -shared -fPIC -o libktapi.so ktapi.c (Mono finds libktapi.so for "ktapi.dll"). */
#include <stdio.h>

#define API_OK 1
#define PINS 256

static unsigned int pins[PINS];

/* A pin outside the board's range is not kept. */
static int set_pin(int index, unsigned int value)
{
    if (index < 0 || index >= PINS)
        return API_OK;
    if (pins[index] != value) {
        pins[index] = value;
        fprintf(stderr, "GPIO %d = %u\n", index, value);
        fflush(stderr);
    }
    return API_OK;
}

int KT_API_Open(int sf) { (void)sf; return API_OK; }
int KT_API_Close(void) { return API_OK; }
int SetGPIODir(unsigned char gpio) { (void)gpio; return API_OK; }
int SetClrGPIO(unsigned char gpio, int setclr) { return set_pin(gpio, setclr ? 1 : 0); }
int SetGPIOValue(int index, unsigned int value) { return set_pin(index, value); }
int SetGPIOConfig(int index, unsigned int value) { (void)index; (void)value; return API_OK; }

int GetGPIOValue(int index, unsigned int *value)
{
    if (value != NULL)
        *value = (index >= 0 && index < PINS) ? pins[index] : 0;
    return API_OK;
}
