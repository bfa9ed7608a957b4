/* Stand-in for the native AsProductHelper.dll, the device helper that reports which kind of
 * machine the product is installed on. It returns the model code given in the environment
 * variable ASPRODUCTHELPER_MODEL (decimal, or hex with 0x), or -1 (not identified) when none is
 * set, so a run or a test decides which branch of InstallAction.CheckBriveriaModel is taken. */
#include <stdlib.h>

long long GPL_CheckBRIVERIAModels(void)
{
    const char *model = getenv("ASPRODUCTHELPER_MODEL");
    return model ? strtoll(model, NULL, 0) : -1;
}
