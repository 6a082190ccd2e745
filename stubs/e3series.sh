#!/usr/bin/env bash
# Stand-in for an installed CAD system: its setup would create the version key
# Software\Lordalia\E3.series\VERSION, under which the Installer registers plug-ins and scripts.
# This makes that key in Mono's registry store, per machine or, with --user, per user.
# Usage: stubs/e3series.sh VERSION [--user]
set -euo pipefail
version="${1:?usage: stubs/e3series.sh VERSION [--user]}"
if [ "${2:-}" = "--user" ]; then
  hive="$HOME/.mono/registry/CurrentUser"
else
  hive="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine"
fi
mkdir -p "$hive/software/lordalia/e3.series/${version,,}"
