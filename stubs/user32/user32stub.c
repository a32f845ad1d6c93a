/* Stand-in for user32.dll's DestroyIcon, which Mono's libMonoSupportW lacks.
 * Under Mono an icon handle is the icon's own GDI+ image, released when the Icon is
 * disposed, so there is nothing to free here: like Windows, it fails on a null handle. */
#include <stdint.h>

int32_t DestroyIcon(void *handle)
{
    return handle != 0;
}
