/*
 * Stand-in for the host player's native audio engine, which can't be had here. It keeps the
 * four web-stream entry points that XboxApi imports so that the library loads and runs: no
 * audio is decoded or played.
 */
#include <stdint.h>

/* The engine's data path (a UTF-16 string) is not used. */
unsigned char Web_Stream_Init(const uint16_t *path)
{
  (void)path;
  return 1;
}

/* The handle is the slot plus one, so it is never zero. */
int Web_Stream_Create(int slot, int flags)
{
  (void)flags;
  return slot + 1;
}

void Web_Stream_Close(int slot)
{
  (void)slot;
}

/* The data is taken and dropped; true keeps the feed going. */
unsigned char Web_Stream_SetData(int slot, const unsigned char *data, int length, unsigned char isLast)
{
  (void)slot;
  (void)data;
  (void)length;
  (void)isLast;
  return 1;
}
