/* The native test library that both programs load as TestLib.dll; cdecl, the C default. */

static void (*kept)(int count);
static int calls;

void SetCallback(void (*callback)(int count))
{
    kept = callback;
}

void InvokeCallback(void)
{
    kept(++calls);
}
