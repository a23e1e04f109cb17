#!/bin/sh
# HTTP proxy stand-in for the tracker reports: Debian's tinyproxy on 127.0.0.1:PORT, asking for
# Basic authentication when USER and PASSWORD are given. Mono sends requests for localhost and
# 127.x.x.x around any proxy, so the proxy runs in a private mount namespace whose /etc/hosts also
# names NAME (default tracker.test) 127.0.0.1: a tracker at http://NAME:PORT/ is reached through
# the proxy only, and nothing outside this machine is called.
# Usage (as root): sh proxy.sh PORT [USER PASSWORD [NAME]]
set -e
dir=$(mktemp -d)
{ echo "Port $1"; echo "Listen 127.0.0.1"; echo "Allow 127.0.0.1"; echo "Timeout 30"
  echo "LogLevel Error"; echo "DisableViaHeader Yes"; [ -z "$2" ] || echo "BasicAuth $2 $3"; } > "$dir/tinyproxy.conf"
printf '127.0.0.1\tlocalhost %s\n' "${4:-tracker.test}" > "$dir/hosts"
exec unshare -m sh -c "mount --bind '$dir/hosts' /etc/hosts && exec tinyproxy -d -c '$dir/tinyproxy.conf'"
