/*
 * Stands in for the Windows DLL functions that the programs call through Declare/DllImport
 * (user32 LockWindowUpdate, shell32 SHGetFolderPath, advapi32 LookupAccountSidA). Mono's dllmap
 * (see dllmap.config) sends those calls here. Built by stubs/Windows/Windows.vbproj into
 * bin/libspfrwin.so.
 */
#include <stdlib.h>
#include <string.h>

#define CSIDL_COMMON_DOCUMENTS 0x2E
#define MAX_PATH 260

/* There are no native windows to freeze here: report success, as user32 does. */
long long LockWindowUpdate(long long hwndLock)
{
    (void)hwndLock;
    return 1;
}

/*
 * Only the common documents folder is asked for. It is the folder that SPFR_COMMON_DOCUMENTS
 * names, else /usr/share/Documents (beside /usr/share, which Mono gives as the common
 * application data folder). The path goes out as the ANSI (UTF-8 under Mono) text the caller's
 * StringBuilder takes. Other folders give E_INVALIDARG, as shell32 does for unknown ids.
 */
int SHGetFolderPath(void *hwndOwner, int nFolder, void *hToken, int dwFlags, char *pszPath)
{
    const char *folder;
    (void)hwndOwner; (void)hToken; (void)dwFlags;
    if (pszPath == NULL || (nFolder & 0xFF) != CSIDL_COMMON_DOCUMENTS)
        return (int)0x80070057; /* E_INVALIDARG */
    folder = getenv("SPFR_COMMON_DOCUMENTS");
    if (folder == NULL || folder[0] == '\0')
        folder = "/usr/share/Documents";
    strncpy(pszPath, folder, MAX_PATH - 1);
    pszPath[MAX_PATH - 1] = '\0';
    return 0; /* S_OK */
}

/* No account database holds Windows SIDs here: the lookup fails, and the caller shows the SID. */
int LookupAccountSidA(const char *systemName, const unsigned char *sid, char *name, int *cchName,
                      char *domain, int *cchDomain, int *use)
{
    (void)systemName; (void)sid; (void)name; (void)cchName; (void)domain; (void)cchDomain; (void)use;
    return 0;
}
