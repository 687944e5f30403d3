/* Stand-in for the licence library, which can't be had here. It always refuses: no serial, key,
 * file, setting or variable passes its checks. It keeps only which server path it was told to
 * use, which getUsedServerPath tells (0 the default, 1 the CRA server path, 2 the SiteManager
 * path). */
static int used_server_path;

short checkFirstValidity(void **serial)
{
    return 0;
}

short checkThirdValidity(const char *serial)
{
    return 0;
}

int master(const char *fingerprint)
{
    return 0;
}

void setUseCRAServerPath(void)
{
    used_server_path = 1;
}

void setUseSiteManagerPath(void)
{
    used_server_path = 2;
}

int getUsedServerPath(void)
{
    return used_server_path;
}
