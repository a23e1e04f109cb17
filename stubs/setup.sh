#!/bin/sh
# Prepares the stand-ins of stubs/ on this machine (as root): the upload site's certificate,
# trusted by the system and by Mono's store. libkernel32.so is built by GalraRia's build.
set -e
cd "$(dirname "$0")"
sh upload-site/make-cert.sh
cp upload-site/cert/cert.pem /usr/local/share/ca-certificates/galraria-upload-site.crt
update-ca-certificates >/dev/null
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt
