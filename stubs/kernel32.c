/* Stand-in for the Windows API GetThreadLocale of kernel32.dll, which the Impl classes
   P/Invoke. Built by stubs/STUBS.vbproj into kernel32.dll.so, the name the .NET loader tries on
   Linux. It returns the LCID of the process locale (LC_ALL, LC_MESSAGES, LANG), 1033 when unset. */
#include <stdlib.h>
#include <string.h>

static const struct { const char *name; int lcid; } locales[] = {
    {"en_US", 1033}, {"en_GB", 2057}, {"fr_FR", 1036}, {"fr_BE", 2060}, {"fr_CH", 4108},
    {"fr_CA", 3084}, {"de_DE", 1031}, {"de_CH", 2055}, {"es_ES", 3082}, {"it_IT", 1040},
    {"nl_NL", 1043}, {"nl_BE", 2067}, {"pt_PT", 2070}, {"en", 1033}, {"fr", 1036},
    {"de", 1031}, {"es", 3082}, {"it", 1040}, {"nl", 1043}, {"pt", 2070}};

int GetThreadLocale(void)
{
    const char *vars[] = {"LC_ALL", "LC_MESSAGES", "LANG"};
    for (size_t v = 0; v < sizeof vars / sizeof *vars; v++) {
        const char *value = getenv(vars[v]);
        if (value == NULL || *value == '\0')
            continue;
        for (size_t i = 0; i < sizeof locales / sizeof *locales; i++) {
            size_t n = strlen(locales[i].name);
            if (strncmp(value, locales[i].name, n) == 0 && strchr("._@", value[n]) != NULL)
                return locales[i].lcid;
        }
        return 1033;
    }
    return 1033;
}
