/*
 * Stand-in for filechck.dll, the native Windows licence library that the License Manager
 * (001_ControlActivation, clsProductActivation.vb) calls through DllImport. Built with gcc as
 * libfilechck.so beside the exe, where Mono finds it for "filechck.dll".
 *
 * It grants no licence and makes no key. AuditLicense reports "never authorized"; the licence
 * server is never reached and always refuses: InternetActivate and ReturnLicense answer
 * CPROT_LICENSE_NUMBER_NOT_AUTHORIZED (-69), InstallLicense CPROT_BAD_UNLOCK_CODE (-3), and
 * RemoveLicense, ExportLicense and ReturnLicense answer CPROT_PRODUCT_NOT_AUTHORIZED (-4) while
 * no licence is installed. The installation ID and computer ID are computed from this machine
 * (/etc/machine-id, else the host name). GetHostName answers the FILECHCK_HOST environment
 * variable, "localhost" when it is unset.
 *
 * Test-only: FilechckTestSetState(status, month, day, year, uses) puts the library into another
 * licence state. Only tests call it (through their own DllImport); the program never does.
 *   status  a licence state as AuditLicense reports it (CPROT_NEVER_AUTHORIZED 0 ..
 *           CPROT_LICENSE_REMOVED 20), e.g. 2 unlimited licence, 5 trial limited by days,
 *           4 or 6 limited by uses, 3 lease.
 *   month, day, year  the expiry date (all 0: none). Once it has passed, AuditLicense reports
 *           the state as expired (5, 7 -> 9; 3, 13 -> 11).
 *   uses    the uses left (ViewUses). At 0, 6 and 7 report 10 and 4 reports 12.
 * Returns CPROT_OK (0), or CPROT_BAD_PARM (-2) for a status outside 0..20 or a date part out
 * of range. The state lives in this process only.
 */
#define _DEFAULT_SOURCE /* gethostname */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

/* return codes (clsProductActivation's CPROT_* constants) */
#define CPROT_OK 0
#define CPROT_MISSING_PARM (-1)
#define CPROT_BAD_PARM (-2)
#define CPROT_BAD_UNLOCK_CODE (-3)
#define CPROT_PRODUCT_NOT_AUTHORIZED (-4)
#define CPROT_INVALID_LICENSE_NUMBER (-20)
#define CPROT_LICENSE_ALREADY_INSTALLED (-29)
#define CPROT_LICENSE_NUMBER_NOT_AUTHORIZED (-69)

/* licence states written by AuditLicense */
#define CPROT_NEVER_AUTHORIZED 0
#define CPROT_LEASE_PERIOD_LIMITED 3
#define CPROT_AUTHORIZED_USES_LIMITED 4
#define CPROT_DEMO_DAYS_LIMITED 5
#define CPROT_DEMO_USES_LIMITED 6
#define CPROT_DEMO_USES_DAYS_LIMITED 7
#define CPROT_DEMO_DAYS_EXPIRED 9
#define CPROT_DEMO_USES_EXPIRED 10
#define CPROT_LEASE_PERIOD_EXPIRED 11
#define CPROT_AUTHORIZED_USES_EXPIRED 12
#define CPROT_LEASE_USES_LIMITED 13
#define CPROT_LICENSE_REMOVED 20

#define LIBRARY_VERSION 593   /* 5.9.3: the callers need 593 or more, first digit 5 */
#define ACTIVATION_METHOD 0   /* manual deactivation by removal code, no licence certificate */

static int state_status = CPROT_NEVER_AUTHORIZED;
static int state_month, state_day, state_year, state_uses;
static char proxy_username[101], proxy_password[101];

/* FNV-1a, 64 bit */
static unsigned long long hash_text(unsigned long long h, const char *text)
{
    for (; *text; text++) {
        h ^= (unsigned char)*text;
        h *= 1099511628211ULL;
    }
    return h;
}

/* Writes count decimal digits derived from this machine's identity, salt and extra text. */
static void machine_digits(char *out, int count, const char *salt, const char *extra)
{
    char machine[256] = "";
    FILE *f = fopen("/etc/machine-id", "r");
    if (f) {
        if (!fgets(machine, sizeof machine, f))
            machine[0] = '\0';
        fclose(f);
    }
    machine[strcspn(machine, "\r\n")] = '\0';
    if (machine[0] == '\0' && gethostname(machine, sizeof machine - 1) != 0)
        strcpy(machine, "unknown");

    unsigned long long h = hash_text(hash_text(hash_text(14695981039346656037ULL, machine), salt), extra);
    for (int i = 0; i < count; i++) {
        out[i] = (char)('0' + (h >> 33) % 10);
        h = h * 6364136223846793005ULL + 1442695040888963407ULL;
    }
    out[count] = '\0';
}

static int is_license_number(const char *number)
{
    size_t length = strlen(number);
    return (length == 15 || length == 18) && strspn(number, "0123456789") == length;
}

/* A licence (not a trial) is installed on this machine. */
static int license_installed(void)
{
    switch (state_status) {
    case 2: case 3: case 4: case 8: case 11: case 12: case 13:
        return 1;
    default:
        return 0;
    }
}

static void clear_state(int status)
{
    state_status = status;
    state_month = state_day = state_year = state_uses = 0;
}

int AuditLicense(int *parmValue)
{
    if (!parmValue)
        return CPROT_MISSING_PARM;
    int status = state_status;
    if (state_year > 0) {
        time_t now = time(NULL);
        struct tm *today = localtime(&now);
        long expiry = state_year * 10000L + state_month * 100 + state_day;
        long current = (today->tm_year + 1900) * 10000L + (today->tm_mon + 1) * 100 + today->tm_mday;
        if (current > expiry) {
            if (status == CPROT_DEMO_DAYS_LIMITED || status == CPROT_DEMO_USES_DAYS_LIMITED)
                status = CPROT_DEMO_DAYS_EXPIRED;
            else if (status == CPROT_LEASE_PERIOD_LIMITED || status == CPROT_LEASE_USES_LIMITED)
                status = CPROT_LEASE_PERIOD_EXPIRED;
        }
    }
    if (state_uses <= 0) {
        if (status == CPROT_DEMO_USES_LIMITED || status == CPROT_DEMO_USES_DAYS_LIMITED)
            status = CPROT_DEMO_USES_EXPIRED;
        else if (status == CPROT_AUTHORIZED_USES_LIMITED)
            status = CPROT_AUTHORIZED_USES_EXPIRED;
    }
    *parmValue = status;
    switch (status) {
    case 2: case 3: case 4: case 5: case 6: case 7: case 8: case 13: case 15: case 16:
        return CPROT_OK;
    default:
        return CPROT_PRODUCT_NOT_AUTHORIZED;
    }
}

/* The installation ID: 12 digits, shown by the callers in groups of four. */
int DisplayInstallationID(char *parmInstallationID)
{
    if (!parmInstallationID)
        return CPROT_MISSING_PARM;
    machine_digits(parmInstallationID, 12, "installation", "");
    return CPROT_OK;
}

/* The computer ID: 20 digits. */
int GetComputerID(char *parmComputerID)
{
    if (!parmComputerID)
        return CPROT_MISSING_PARM;
    machine_digits(parmComputerID, 20, "computer", "");
    return CPROT_OK;
}

/* Keeps the proxy credentials for the next call to the licence server. */
int EnterAuthenticationInformation(const char *parmProxyUsername, const char *parmProxyPassword)
{
    if (!parmProxyUsername || !parmProxyPassword)
        return CPROT_MISSING_PARM;
    snprintf(proxy_username, sizeof proxy_username, "%s", parmProxyUsername);
    snprintf(proxy_password, sizeof proxy_password, "%s", parmProxyPassword);
    return CPROT_OK;
}

/* Moves an installed licence into a certificate code (16 digits; the out-buffer holds 250). */
int ExportLicense(const char *parmLicenseNumber, char *parmReturnCode)
{
    if (!parmLicenseNumber || !parmReturnCode)
        return CPROT_MISSING_PARM;
    if (!license_installed())
        return CPROT_PRODUCT_NOT_AUTHORIZED;
    if (!is_license_number(parmLicenseNumber))
        return CPROT_INVALID_LICENSE_NUMBER;
    machine_digits(parmReturnCode, 16, "certificate", parmLicenseNumber);
    clear_state(CPROT_LICENSE_REMOVED);
    return CPROT_OK;
}

int GetActivationMethod(void)
{
    return ACTIVATION_METHOD;
}

/* 1 when licences move by certificate, else 0. */
int UsesLicenseCertificate(void)
{
    return ACTIVATION_METHOD & 1;
}

/* The activation host: FILECHCK_HOST, else localhost. The out-buffer holds 100. */
int GetHostName(char *parmHostName)
{
    const char *host = getenv("FILECHCK_HOST");
    if (!parmHostName)
        return CPROT_MISSING_PARM;
    snprintf(parmHostName, 100, "%s", host && *host ? host : "localhost");
    return CPROT_OK;
}

/* No unlock code or certificate is ever valid here. */
int InstallLicense(const char *parmUnlockCode)
{
    if (!parmUnlockCode || !*parmUnlockCode)
        return CPROT_MISSING_PARM;
    if (license_installed())
        return CPROT_LICENSE_ALREADY_INSTALLED;
    return CPROT_BAD_UNLOCK_CODE;
}

/* parmProxyPort is NULL when no proxy is used. The licence server refuses every number. */
int InternetActivate(const char *parmLicenseCode, const char *parmProxyPort, int parmPortNumber)
{
    (void)parmProxyPort;
    (void)parmPortNumber;
    if (!parmLicenseCode || !*parmLicenseCode)
        return CPROT_MISSING_PARM;
    if (!is_license_number(parmLicenseCode))
        return CPROT_INVALID_LICENSE_NUMBER;
    if (license_installed())
        return CPROT_LICENSE_ALREADY_INSTALLED;
    return CPROT_LICENSE_NUMBER_NOT_AUTHORIZED;
}

/* Removes an installed licence and writes the proof-of-removal code, 12 digits (buffer 20). */
int RemoveLicense(char *parmRemovalCode)
{
    char when[32];
    if (!parmRemovalCode)
        return CPROT_MISSING_PARM;
    if (!license_installed())
        return CPROT_PRODUCT_NOT_AUTHORIZED;
    snprintf(when, sizeof when, "%ld", (long)time(NULL));
    machine_digits(parmRemovalCode, 12, "removal", when);
    clear_state(CPROT_LICENSE_REMOVED);
    return CPROT_OK;
}

/* Returning a licence goes to the licence server, which refuses. */
int ReturnLicense(const char *parmLicenseCode, const char *parmProxyPort, int parmPortNumber)
{
    (void)parmProxyPort;
    (void)parmPortNumber;
    if (!parmLicenseCode || !*parmLicenseCode)
        return CPROT_MISSING_PARM;
    if (!license_installed())
        return CPROT_PRODUCT_NOT_AUTHORIZED;
    return CPROT_LICENSE_NUMBER_NOT_AUTHORIZED;
}

int ReturnVersion(void)
{
    return LIBRARY_VERSION;
}

int ViewExpirationDate(int *parmMonth, int *parmDay, int *parmYear)
{
    if (!parmMonth || !parmDay || !parmYear)
        return CPROT_MISSING_PARM;
    *parmMonth = state_month;
    *parmDay = state_day;
    *parmYear = state_year;
    return CPROT_OK;
}

/*
 * Both ViewUses overloads land here: with no argument (4xx libraries) or with a use counter
 * (5xx). The argument may be absent, so it is never read; the uses left are returned.
 */
int ViewUses(int *parmUsesNum)
{
    (void)parmUsesNum;
    return state_uses;
}

/* Test-only (see the top of this file). */
int FilechckTestSetState(int status, int month, int day, int year, int uses)
{
    if (status < 0 || status > CPROT_LICENSE_REMOVED || month < 0 || month > 12 || day < 0 || day > 31 || year < 0)
        return CPROT_BAD_PARM;
    state_status = status;
    state_month = month;
    state_day = day;
    state_year = year;
    state_uses = uses;
    return CPROT_OK;
}
