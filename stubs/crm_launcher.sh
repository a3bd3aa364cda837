#!/bin/sh
# Stand-in for the CRM program that the connector launches with its export file: it records the
# path it got in crm_launcher.log beside it.
echo "$1" >> "$(dirname "$0")/crm_launcher.log"
